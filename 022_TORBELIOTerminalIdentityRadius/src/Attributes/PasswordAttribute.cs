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
            // With no value, no bytes are produced at all, rather than an empty hidden password.
            if (this.Value == null)
                return null;
            
            int index = 0;
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();

            // The first block is masked with a hash of the secret plus the request authenticator.
            string b = Secret + Encoding.Default.GetString(RequestAuthenticator);
            string md5Result = BitConverter.ToString(md5.ComputeHash(Encoding.ASCII.GetBytes(b))).Replace("-", string.Empty);
            // Rounds up to whole 16-byte blocks. For example, 20 characters give 2 blocks and 32
            // output bytes.
            int passwordLength = (int)Math.Ceiling((double)this.Value.Length / 16.0);
            byte[] passwordShifted = new byte[passwordLength * 16];


            for (int k = 0; k < passwordLength; k++)
            {
                string passwordSegment = this.Value.Length < (k + 1) * 16 ?
                    this.Value.Substring(k * 16, this.Value.Length - k * 16) : this.Value.Substring(k * 16, 16);

                for (int i = 0; i <= 15; i++)
                {
                    int w = (2 * i > md5Result.Length ? 0 : Convert.ToInt32(md5Result.Substring(2 * i, 2), 16));
                    // A short final segment is padded with zeros before masking.
                    int p = (i < passwordSegment.Length ? passwordSegment[i] : 0);
                    int x = w ^ p;
                    passwordShifted[index] = (byte)x;
                    index++;
                }

                byte[] tempArray = new byte[16];
                Array.Copy(passwordShifted, k * 16, tempArray, 0, 16);
                // Each later block's mask hashes the secret plus the previous output block, so
                // blocks must be produced in order.
                string tempMd5Base = this.Secret + Encoding.Default.GetString(tempArray);

                MD5CryptoServiceProvider newCrypto = new MD5CryptoServiceProvider();
                md5Result = BitConverter.ToString(newCrypto.ComputeHash(Encoding.Default.GetBytes(tempMd5Base))).Replace("-", string.Empty);
            }
            return passwordShifted;
        }

        public override string ToString()
        {
            return Value.ToString();
        }
    }
}
