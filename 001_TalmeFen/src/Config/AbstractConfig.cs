using SocketIOClient.Transport.WebSockets;
using System.Linq;
using System.Reflection;

namespace TalmeFen.Config
{
    public class AbstractConfig
    {
        /// <summary>
        /// Copy all readable and writable properties of source to target, skipping values that are null in source
        /// </summary>
        protected void CopyValues<T>(T target, T source)
        {
            foreach (PropertyInfo prop in typeof(T).GetProperties().Where(prop => prop.CanRead && prop.CanWrite))
            {
                object value = prop.GetValue(source);

                if (value != null)
                {
                    prop.SetValue(target, value);
                }
            }
        }
    }
}
