namespace versaChatLibrary
{
    /// <summary>
    /// The chat's encryption is the core library's: EncryptString (DES, Base64) of utils1.
    /// </summary>
    public class versaEncryption : AlreRen.belroLor.Library.utils1
    {
    }
}
