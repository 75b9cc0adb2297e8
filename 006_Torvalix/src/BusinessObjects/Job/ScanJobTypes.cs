namespace Torvalix.BusinessObjects.Job
{
using System;
using System.Collections.Generic;
using System.Collections.Specialized;

using Osa.Components.Metadata;

using Torvalix.BusinessObjects.Common;
using Torvalix.BusinessObjects.Device;
using Torvalix.BusinessObjects.Documents;
using Torvalix.BusinessObjects.Event;

/// <summary>
/// The settings of a job: a copy of what its device allows, to be changed and sent.
/// </summary>
public class SettingsManager
{
    private MfpJobEnum _jobType;
    private MetadataCollection _completeSettings;

    public SettingsManager(MfpJobEnum jobType, MetadataCollection allowedSettings)
    {
        _jobType = jobType;
        _completeSettings = allowedSettings == null ? null : (MetadataCollection)allowedSettings.Copy();
    }

    public MfpJobEnum JobType
    {
        get { return _jobType; }
    }

    public MetadataCollection CompleteSettings
    {
        get { return _completeSettings; }
    }
}

/// <summary>
/// Where a scan job is: created, scanning, a page scanned, cancelled, or ended.
/// </summary>
public enum OsaScanState
{
    JobCreated,
    InScanning,
    Scanned,
    ScanCancelled,
    ScanJobEnd,
}

/// <summary>
/// The results a device reports for a completed job.
/// </summary>
public class OsaJobResults
{
    private OsaJob _jobInfo;
    private OsaDevice _deviceInfo;
    private NameValueCollection _properties;

    public OsaJobResults(OsaJob jobInfo, OsaDevice deviceInfo, NameValueCollection properties)
    {
        _jobInfo = jobInfo;
        _deviceInfo = deviceInfo;
        _properties = properties;
    }

    public OsaJob JobInfo
    {
        get { return _jobInfo; }
    }

    public OsaDevice DeviceInfo
    {
        get { return _deviceInfo; }
    }

    /// <summary>
    /// Gets the result properties by sys-name.
    /// </summary>
    public NameValueCollection Properties
    {
        get { return _properties; }
    }
}

/// <summary>
/// The results of a scan job, with the name of the document it delivered.
/// </summary>
public class OsaScanJobResults : OsaJobResults
{
    private string _fileName;

    public OsaScanJobResults(OsaJob jobInfo, OsaDevice deviceInfo, NameValueCollection properties, string fileName)
        : base(jobInfo, deviceInfo, properties)
    {
        _fileName = fileName;
    }

    public string FileName
    {
        get { return _fileName; }
    }
}

/// <summary>
/// A page of a scan job was scanned.
/// </summary>
public class OsaScanCompletedEventArgs : OsaJobEventArgs
{
    private int _pageNumber;

    public OsaScanCompletedEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo, OsaJob jobInfo, int pageNumber)
        : base(userInfo, deviceInfo, jobInfo)
    {
        _pageNumber = pageNumber;
    }

    public int PageNumber
    {
        get { return _pageNumber; }
    }
}

/// <summary>
/// A scan job's documents are ready: the documents found, or the exception that kept them from
/// being found.
/// </summary>
public class OsaDocumentReadyEventArgs : OsaJobEventArgs
{
    private List<TorvalixDocument> _documents = new List<TorvalixDocument>();
    private Exception _exception;

    public OsaDocumentReadyEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo, OsaJob jobInfo)
        : base(userInfo, deviceInfo, jobInfo) { }

    public List<TorvalixDocument> Documents
    {
        get { return _documents; }
    }

    public Exception Exception
    {
        get { return _exception; }
        set { _exception = value; }
    }
}

/// <summary>
/// An FTP destination: the server's address (host[:port]), the user and password to log in with,
/// and the folder on the server.
/// </summary>
public class OsaFTPAccessPoint
{
    private string _address;
    private string _userName;
    private string _password;
    private string _destPath;

    public string Address
    {
        get { return _address; }
        set { _address = value; }
    }

    public string UserName
    {
        get { return _userName; }
        set { _userName = value; }
    }

    public string Password
    {
        get { return _password; }
        set { _password = value; }
    }

    public string DestPath
    {
        get { return _destPath; }
        set { _destPath = value; }
    }
}
}
