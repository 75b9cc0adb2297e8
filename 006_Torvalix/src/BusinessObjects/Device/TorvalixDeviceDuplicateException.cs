namespace Torvalix.BusinessObjects.Device
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Thrown when an attempt is made to save a new device
    /// with the same unique identifier as an existing device.
    /// </summary>
    [Serializable]
    public class TorvalixDeviceDuplicateException : TorvalixDeviceException
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="device">Device with duplicate identifier</param>
        public TorvalixDeviceDuplicateException(TorvalixDevice device)
            : base(device, Resource.ResourceManager["Exception.Device.AlreadyExists"]) { }

        /// <summary>
        /// A constructor used when wrapping another exception is desired.
        /// </summary>
        /// <param name="device">Device with duplicate identifier</param>
        /// <param name="message">Description of the exception</param>
        /// <param name="ex">Wrapped exception</param>
        public TorvalixDeviceDuplicateException(TorvalixDevice device, string message, Exception ex)
            : base(device, Resource.ResourceManager["Exception.Device.AlreadyExists"], ex) { }
        
        /// <summary>
        /// Required constructor for serialization
        /// </summary>
        /// <param name="info">The <see cref="SerializationInfo"/> that holds the serialized 
        ///	object data about the exception being thrown.</param>
        /// <param name="context">The <see cref="StreamingContext"/> that contains contextual information 
        ///	about the source or destination.</param>
        public TorvalixDeviceDuplicateException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }
}
