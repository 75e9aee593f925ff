/*
 * Wraps a session-timeout integer attribute, exposing the base class's unsigned stored value as a
 * signed int by casting in both directions.
 */
namespace TORBELIO.Terminal.IdentityRadius.Attributes
{
    class SessionTimeoutAttribute : IntegerAttribute
    {
        public int Value
        {
            get { return (int)BaseUintValue; }
            set { BaseUintValue = (uint)value; }
        }

        /// <summary>
        /// The parameterless form starts the timeout at zero by chaining to the int constructor.
        /// </summary>
        public SessionTimeoutAttribute()
            : this(0)
        { }

        public SessionTimeoutAttribute(int value)
            : base(AttributeType.SessionTimeout, (uint)value)
        { }

        public override string ToString()
        {
            return Value.ToString();
        }
    }
}
