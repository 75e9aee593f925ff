/*
 * Encodes a password attribute by masking its UTF-8 bytes in 16-byte blocks, each XORed with an
 * MD5 hash. The first hash covers the secret and RequestAuthenticator. Each later hash covers the
 * secret and the previous masked block, so the blocks chain in order. Secret and
 * RequestAuthenticator must be set before ValueToByteArray runs, either through the three-argument
 * constructor or through the properties.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace TORBELIO.Terminal.IdentityRadius.Attributes
{
    class PasswordAttribute : StringAttribute
    {
        public string Secret { get; set; }

        public byte[] RequestAuthenticator { get; set; }
        
        public PasswordAttribute()
            : base(AttributeType.UserPassword, null)
        { }

        public PasswordAttribute(string secret, byte[] requestAuthenticator, string value) 
            : base(AttributeType.UserPassword, value)
        {
            this.Secret = secret;
            this.RequestAuthenticator = requestAuthenticator;
        }

        protected override byte[] ValueToByteArray()
        {
            // A null password yields null rather than a masked block.
            if (this.Value == null)
                return null;
            
            int index = 0;
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            byte[] secret = Encoding.UTF8.GetBytes(Secret);
            byte[] password = Encoding.UTF8.GetBytes(this.Value);

            // The first block is masked with a hash of the secret plus the request authenticator,
            // both taken as bytes.
            byte[] md5Result = md5.ComputeHash(Concat(secret, RequestAuthenticator));
            // Rounds up to whole 16-byte blocks, at least one. For example, 20 bytes give 2 blocks
            // and 32 output bytes.
            int passwordLength = Math.Max(1, (password.Length + 15) / 16);
            byte[] passwordShifted = new byte[passwordLength * 16];


            for (int k = 0; k < passwordLength; k++)
            {
                for (int i = 0; i <= 15; i++)
                {
                    // Positions past the end of the password count as zero padding, so the tail of
                    // the last block holds the raw hash bytes.
                    int p = (k * 16 + i < password.Length ? password[k * 16 + i] : 0);
                    passwordShifted[index] = (byte)(md5Result[i] ^ p);
                    index++;
                }

                // The next mask hashes the masked block just written, not the plain bytes, so each
                // block depends on the one before it.
                byte[] tempArray = new byte[16];
                Array.Copy(passwordShifted, k * 16, tempArray, 0, 16);
                md5Result = md5.ComputeHash(Concat(secret, tempArray));
            }
            return passwordShifted;
        }

        /// <summary>
        /// Returns a new array holding first followed by second, leaving both inputs unchanged.
        /// </summary>
        private static byte[] Concat(byte[] first, byte[] second)
        {
            byte[] both = new byte[first.Length + second.Length];
            first.CopyTo(both, 0);
            second.CopyTo(both, first.Length);
            return both;
        }

        public override string ToString()
        {
            return Value.ToString();
        }
    }
}
