namespace Torvalix.BusinessObjects.Device
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Thrown when an attempt is made to save a device with
    /// a unique identifier that has been modified by another user.
    /// </summary>
    [Serializable]
    public class TorvalixDeviceChangeException : TorvalixDeviceException
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="device">Device that has changed</param>
        public TorvalixDeviceChangeException(TorvalixDevice device)
            : base(device, Resource.ResourceManager["Exception.Device.HasChanged"]) { }

        /// <summary>
        /// A constructor used when wrapping another exception is desired.
        /// </summary>
        /// <param name="device">Device that has changed</param>
        /// <param name="message">Description of the exception</param>
        /// <param name="ex">Wrapped exception</param>
        public TorvalixDeviceChangeException(TorvalixDevice device, string message, Exception ex)
            : base(device, Resource.ResourceManager["Exception.Device.HasChanged"], ex) { }

        /// <summary>
        /// Required constructor for serialization
        /// </summary>
        /// <param name="info">The <see cref="SerializationInfo"/> that holds the serialized 
        ///	object data about the exception being thrown.</param>
        /// <param name="context">The <see cref="StreamingContext"/> that contains contextual information 
        ///	about the source or destination.</param>
        public TorvalixDeviceChangeException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }
}
