namespace calvovio.library.class42.request 
{
    using System;
    using System.Xml;

    /// <summary>
    /// 
    /// Class to represent a function within an EMIS Web request, giving its name,
    /// version and parameters.
    /// 
    /// </summary>
    abstract class RequestFunction
    {
        /// <summary>
        /// Subclasses supply the function name and version sent in the request header, and write
        /// their own parameters.
        /// </summary>
        public abstract String Name
        {
            get;
        }

        public abstract String Version
        {
            get;
        }
        public abstract void AddToOutput(XmlWriter writer);
    }
}
