namespace USB_Checker
{
    /// <summary>
    /// Holds one device instance id string as returned by SetupAPI, not just the vendor and product
    /// part.
    /// </summary>
    public class SpecialObject
    {
        // Private field to hold the original string
        private string _instanceId;

        // Constructor that takes a string and stores it
        public SpecialObject(string input)
        {
            _instanceId = input;
        }

        // Public property to access the original string
        public string VIDPID
        {
            get { return _instanceId; }
            set { _instanceId = value; }
        }
    }
}
