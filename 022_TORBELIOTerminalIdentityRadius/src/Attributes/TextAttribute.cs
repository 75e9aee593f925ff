/*
 * Holds a string attribute whose type the caller chooses.
 */
using System.Text;

namespace TORBELIO.Terminal.IdentityRadius.Attributes
{
    class TextAttribute : StringAttribute
    {

        public TextAttribute()
        { }

        public TextAttribute(AttributeType attributeType, string value)
            : base(attributeType, value)
        { }

        /// <summary>
        /// Encodes the value as plain UTF-8 bytes, with no padding or masking, unlike the password
        /// attribute.
        /// </summary>
        protected override byte[] ValueToByteArray()
        {
            return Encoding.UTF8.GetBytes(Value);
        }

        public override string ToString()
        {
            return Value;
        }
    }
}
