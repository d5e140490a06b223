/*
 * Holds one message and whether it came from the system, the user or the assistant. Every set of
 * Message raises PropertyChanged, even when the new text equals the old one, so listeners see each
 * change. Changing Type raises no notification.
 */
using System;

namespace TelviMex.Basic.DTO
{
    public class OpenAPIMessage:System.ComponentModel.INotifyPropertyChanged
    {
        public enum MessageType
        {
            FromSystem,
            FromUser,
            FromAssistant
        }
        private string message;
        public string Message
        {
            get { return message; }
            set
            {
                message = value;
                PropertyChanged?.Invoke(this,new System.ComponentModel.PropertyChangedEventArgs(nameof(Message)));
            }
        }
        public MessageType Type { get; set; }
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    }
}
