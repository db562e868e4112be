using System;
using System.Runtime.InteropServices;
using HashHandler;

namespace Hashing
{
    //this interface will be used to register the dll
    [Guid("6C751E04-C559-4074-9D64-58CE6EAE6B76"), ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IHashing
    {
        //The hash algorithm to be performed
        [DispId(1)]
        Boolean HashPassword(String inLoginName, String inPasswordText, ref String outHashedPassword, ref String outError);
    }
    
    //this class will use the IHashing interface and will be used for the dll registration
    [Guid("375E28CF-8AA6-4E7A-897D-217EB89256BD"), ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class PasswordHashing : IHashing
    {
        //Set DispId for each public function
        [DispId(1)]
        public Boolean HashPassword(String inLoginName, String inPasswordText, ref String outHashedPassword, ref String outError)
        {
            Boolean blnSuccess = false;

            try 
            {
                //compute hashed password
                ComputeHash compute_hashObj = new ComputeHash();
                outHashedPassword = compute_hashObj.ComputeHashSHA1(inLoginName, inPasswordText);

                blnSuccess = true;
            }
            catch(Exception exception) 
            {
                outError = exception.Message;
            }
            
            return blnSuccess;
        }//end method    
    }//end class
}//end namespace
