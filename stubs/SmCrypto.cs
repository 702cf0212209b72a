// Stand-in for the SmCrypto library's SM4 cipher. The key is known but the initialisation vector
// of the stored content is not, so no content can be decrypted here: the call says so, and the
// caller shows the content as stored.
using System;

namespace SmCrypto
{
    public static class SMUtilities
    {
        public static string SM4DecryptCBCHexString(string cipherHex, string key)
            => throw new NotSupportedException("SM4 content cannot be decrypted by this stand-in.");
    }
}
