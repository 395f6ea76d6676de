namespace versaChatLibrary
{
    using System.Collections.Generic;

    /// <summary>
    /// The list of open chat rooms handed to an operator's client (each text field encrypted by the caller).
    /// </summary>
    public class versaChatRoomData
    {
        private List<ChatRoomDetails> _lstversaChatRoom = new List<ChatRoomDetails>();

        public List<ChatRoomDetails> versaChatRoom
        {
            get { return _lstversaChatRoom; }
            set { _lstversaChatRoom = value; }
        }

        public class ChatRoomDetails
        {
            public string SessionID { get; set; }
            public string SessionCode { get; set; }
            public System.DateTime DateCreated { get; set; }
            public string FirstName { get; set; }
            public string LastName { get; set; }
            public string EmailAddress { get; set; }
            public string ChatStatus { get; set; }
            public string ClientAddress { get; set; }
            public string ClientCountry { get; set; }
            public string SystemUserEmail { get; set; }
        }
    }
}
