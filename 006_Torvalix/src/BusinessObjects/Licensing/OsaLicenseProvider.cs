/*
 * Supplies the license for a component type from XML that holds a vendor key, a vendor name and a
 * vendor phone. At run time, when the LicenseContext already holds a saved key, that XML is
 * checked and wrapped in an OsaLicense. Otherwise the OSA.NET.LIC file is located, first through a
 * registry folder and then beside the component's assembly; it is then loaded, wrapped and saved
 * back to the context. A failure gives a null license, or a LicenseException when allowExceptions
 * is true.
 */
namespace Torvalix.BusinessObjects.Licensing
{

using System;
using System.Xml;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;

using Microsoft.Win32;

using log4net;

public sealed class OsaLicenseProvider : LicenseProvider
{
    private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

    /// <summary>
    /// Tag names are looked up anywhere in the license XML, and only the first matching element of
    /// each is read.
    /// </summary>
    private const string __VENDOR_KEY = "VendorKey";
    private const string __VENDOR_NAME = "Name";
    private const string __VENDOR_PHONE = "Phone";
    private const string __LICENSE_FILENAME = "OSA.NET.LIC";

    #region License Class
    // ------------------------------------------------
    public class OsaLicense : License
    {
        private OsaLicenseProvider _owner;
        private string _key, _vendorname, _vendorphone;

		#region Constructor
		// ------------------------------------------------
		/// <summary>
		/// Creates a new license.
		/// </summary>
		/// <param name="owner">License provider that owns this license.</param>
		public OsaLicense(OsaLicenseProvider owner, string xmlData)
		{
            _owner = owner;

			XmlDocument xml = new XmlDocument();
			// Clearing XmlResolver stops the parser from fetching external DTDs or entities while
			// it loads the XML.
			xml.XmlResolver = null;
			// Malformed XML leaves the key, name and phone as empty strings and is logged instead
			// of thrown; only XmlException is handled here.
			try 
			{
				xml.LoadXml(xmlData);
				_key = xml.GetElementsByTagName(__VENDOR_KEY)[0].InnerText;
				_vendorname = xml.GetElementsByTagName(__VENDOR_NAME)[0].InnerText;
				_vendorphone = xml.GetElementsByTagName(__VENDOR_PHONE)[0].InnerText;
			}
			catch (XmlException exception)
			{
				_key = String.Empty;
				_vendorname = String.Empty;
				_vendorphone = String.Empty;
				if (log.IsErrorEnabled)
				{
					log.Error(exception.Message, exception);
				}
			}
		}
        // ------------------------------------------------
        #endregion

        // ------------------------------------------------
        public override string LicenseKey
        {
            get { return _key; }
        }

        // ------------------------------------------------
        public string VendorName
        {
            get { return _vendorname; }
            set { _vendorname = value; }
        }

		// ------------------------------------------------
		public string VendorPhone
		{
			get { return _vendorphone; }
			set { _vendorphone = value; }
		}

        // ------------------------------------------------
        public override void Dispose()
        {
			// The license holds no unmanaged state, so disposal only suppresses finalization.
			System.GC.SuppressFinalize(this);
        }
    }
    #endregion

    // ------------------------------------------------
    public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("OsaLicenseProvider::GetLicense");
        }

        OsaLicenseProvider.OsaLicense result = null;

        // A null context throws ApplicationException even when allowExceptions is false.
        if (context == null)
        {
            throw new ApplicationException(Resource.ResourceManager["Exception.MissingContext"]);
        }

        if (context != null)
        {
            // ------------------------------------------------
            if (context.UsageMode == LicenseUsageMode.Runtime && context.GetSavedLicenseKey(type, null) != null)
            {
				try
				{
					// Every failure in this try, including the ApplicationExceptions raised here,
					// reaches the catch below, which leaves the result null unless allowExceptions
					// asks for a LicenseException.
					string key = context.GetSavedLicenseKey(type, null);  // Get the embedded resource.
					
					if (String.IsNullOrEmpty(key))
					{
						if (log.IsDebugEnabled)
						{
							log.Debug("LICENSE FAIL! Context.GetSavedLicenseKey returned null or empty string.");
						}
						throw new ApplicationException(Resource.ResourceManager["Exception.LicenseNotFound"]);
					}

					if (log.IsDebugEnabled)
					{
						log.Debug("LICENSE Context.GetSavedLicenseKey returned a non empty string.");
					}

					string vendorKey = String.Empty;

					XmlDocument licenseDoc = new XmlDocument();
					licenseDoc.XmlResolver = null;

					try
					{
						licenseDoc.LoadXml(key);
					}
					catch
					{
						if (log.IsDebugEnabled)
						{
							log.Debug("LICENSE FAIL! Unable to load the XML document from the embedded string");
						}
						throw new ApplicationException(Resource.ResourceManager["Exception.InvalidLicense"]);
					}

					XmlNodeList modifyNodes = licenseDoc.GetElementsByTagName(__VENDOR_KEY);
					// An empty VendorKey makes the license invalid, the same as XML that cannot be
					// parsed.
					vendorKey = modifyNodes[0].InnerText;

					if (String.IsNullOrEmpty(vendorKey))
					{
						if (log.IsDebugEnabled)
						{
							log.Debug("LICENSE FAIL! Unable to get the Vendor key information from the loaded XML document");
						}

						throw new ApplicationException(Resource.ResourceManager["Exception.InvalidLicense"]);
					}

					if (log.IsDebugEnabled)
					{
						// Making a copy of the XML document so that the XML data can be logged without the Vendor Key
						XmlDocument xmldoc = new XmlDocument();
						xmldoc.XmlResolver = null;
						xmldoc.LoadXml(key);
						XmlNodeList nodes = xmldoc.GetElementsByTagName(__VENDOR_KEY);
						// Only the first VendorKey element is masked, which is the one that was
						// read above.
						nodes[0].InnerText = "--------SOME VENDOR KEY--------------";
						log.Debug("LICENSE --- Vendor License is --" + xmldoc.InnerXml);
					}

					result = new OsaLicenseProvider.OsaLicense(this, key);
				}
				catch (Exception exception)
				{
					if (log.IsDebugEnabled)
					{
						log.Debug("Unable to get the licence or invalid license");
					}
					if (allowExceptions)
					{
						throw new LicenseException(type, instance, Resource.ResourceManager["Exception.InvalidLicense"], exception);
					}
				}
			}
			else
			{
				// Look up the licence in the registry first, before reading the file
				string	strError		= "";
				bool	bIsInvalid		= false;


				try
				{
					string filePath = String.Empty;

					// The default value of this registry key is taken as a folder and the file
					// name is appended to it. If that file does not exist, filePath is cleared so
					// the assembly-folder fallback runs.
					RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\OSA.Net");
					if (key != null)
					{
						filePath =  (string)key.GetValue("");
						if (!String.IsNullOrEmpty(filePath))
						{
							filePath += "\\" + __LICENSE_FILENAME;
						}
						key.Close();
						if (!File.Exists(filePath))
						{
							filePath = String.Empty;
						}
					}

					if (String.IsNullOrEmpty(filePath))
					{
						string executingAssemblyPath = String.Empty;

						// Get the path to the executing assembly
						ITypeResolutionService typeResService = (ITypeResolutionService)context.GetService(typeof(ITypeResolutionService));
						// The type resolution service, when the context offers one, gives the
						// assembly's path; otherwise the module's fully qualified name is used,
						// and the license file is expected in that same folder.
						if (typeResService != null)
						{
							executingAssemblyPath = typeResService.GetPathOfAssembly(type.Assembly.GetName());
						}

						// If no path, then use the type's path
						if (String.IsNullOrEmpty(executingAssemblyPath)) 
						{
							executingAssemblyPath = type.Module.FullyQualifiedName;
						}

						// Combine the executing assembly's path with the type.
						filePath = Path.Combine(Path.GetDirectoryName(executingAssemblyPath), __LICENSE_FILENAME);
					}

					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					// The loaded document's InnerXml serves both as the license data and as the
					// key saved to the context.
					doc.Load(filePath);
					XmlNodeList modifyNodes = doc.GetElementsByTagName(__VENDOR_KEY);
					string vendorKey = modifyNodes[0].InnerText;

					if (vendorKey != null)
					{
						result = new OsaLicenseProvider.OsaLicense(this, doc.InnerXml);
					}
			
					// Set the runtime license key.
					if (result != null) 
					{
						// Saving the XML lets a context that stores keys return it from
						// GetSavedLicenseKey on a later call, which then takes the saved-key
						// branch.
						context.SetSavedLicenseKey(type, doc.InnerXml);
					}
				}
				catch (LicenseException exception)
				{
					log.Error(exception.Message, exception);

					if (allowExceptions)
					{
						throw exception;
					}
				}
				catch (XmlException exception)
				{
					// These exception types only mark the license as invalid. The message is
					// logged below, and a LicenseException follows only when allowExceptions is
					// true; otherwise null is returned.
					bIsInvalid		= true;
					strError		= exception.Message;
				}
				catch (System.Security.SecurityException exception)
				{
					bIsInvalid		= true;
					strError		= exception.Message;
				}
				catch (ArgumentNullException exception)
				{
					bIsInvalid		= true;
					strError		= exception.Message;
				}
				catch (ArgumentException exception)
				{
					bIsInvalid		= true;
					strError		= exception.Message;
				}
				catch (ObjectDisposedException exception)
				{
					bIsInvalid		= true;
					strError		= exception.Message;
				}
				catch (System.ApplicationException exception)
				{
					bIsInvalid		= true;
					strError		= exception.Message;				
				}
				
				if (bIsInvalid)
				{
					if (log.IsErrorEnabled)
					{
						log.Error(strError);
					}

					if (allowExceptions)
					{
						throw new LicenseException(type, instance, Resource.ResourceManager["Exception.InvalidLicense"]);
					}
				}
            }
            // ------------------------------------------------
        }

        if (log.IsDebugEnabled && result == null)
        {
            log.Debug("LICENSE FAIL! Failed to create a valid OsaLicense object!");
        }

        return result;
    }
}
}
