namespace Torvalix.BusinessObjects
{
using System;
using System.Text;

using Torvalix.BusinessObjects.Common;

/// <summary>
/// Describes a device error as a severity, main code, description and optional list of sub-errors.
/// The public surface is read-only; the internal setters fill it in.
/// </summary>
public class OsaError
{
    private ErrorSeverityEnum		_severity;
    private ErrorMainCodeEnum		_code;
    private string					_description;
    private OsaSubError[]			_suberrorList;
    
    /// <summary>
    /// Gets the severity contained in this OsaError.
    /// </summary>
    public ErrorSeverityEnum Severity           { get { return this._severity; } }
    internal ErrorSeverityEnum SeverityEx       { set { this._severity = value; } }
    
    /// <summary>
    /// Gets the main code contained in this OsaError.
    /// </summary>
    public ErrorMainCodeEnum Code               { get { return this._code; } }
    internal ErrorMainCodeEnum CodeEx           { set { this._code = value; } }
    
    /// <summary>
    /// Gets the description contained in this OsaError.
    /// </summary>
    public string Description                   { get { return this._description; } }
    internal string DescriptionEx               { set { this._description = value; } }
    
    /// <summary>
    /// Gets the list of OsaSubErrors
    /// </summary>
    public OsaSubError[] SubErrorList           { get { return this._suberrorList; } }
    internal OsaSubError[] SubErrorListEx       { set { this._suberrorList = value; } }

    #region public methods
    // ---------------------------------------
	/// <summary>
	/// Build a string which indicates the object's state
	/// </summary>
    public override String ToString()
    {
        StringBuilder builder = new StringBuilder(
            base.ToString() + Environment.NewLine);

		builder.Append("\tCode: " + Code.ToString() + Environment.NewLine +
						"\tSeverity: " + Severity.ToString() + Environment.NewLine +
						"\tDescription: " + Description + Environment.NewLine);

        // A null sub-error list prints no sub-error lines.
        if (this.SubErrorList != null)
        {
            foreach (OsaSubError osaSubError in this.SubErrorList)
            {
			    // Sub-errors are formatted through OsaConverter, not their own ToString.
			    builder.Append("\t\t" + OsaConverter.ToString(osaSubError) + Environment.NewLine);
            }
        }
        return builder.ToString();
    }

    #endregion
}

/// <summary>
/// One detail entry of an OsaError; Raw carries the unconverted data as received.
/// </summary>
public class OsaSubError
{
    private ErrorSubCodeEnum		_code;
    private string					_description;
        
    /// <summary>
    /// Gets the sub code contained in this OsaError.
    /// </summary>
    public ErrorSubCodeEnum Code                { get { return this._code; } }
    internal ErrorSubCodeEnum CodeEx            { set { this._code = value; } }

    /// <summary>
    /// Gets the description contained in this OsaError.
    /// </summary>
    public string Description                   { get { return this._description; } }
    internal string DescriptionEx               { set { this._description = value; } }

    /// <summary>
    /// Gets the raw data contained in this OsaError.
    /// </summary>
    public Object Raw;

	#region public methods
    // ---------------------------------------
	/// <summary>
	/// Build a string which indicates the object's state
	/// </summary>
    public override String ToString()
    {
		return	base.ToString() + 
				Environment.NewLine +
				"\tCode: " + Code +
				Environment.NewLine +
				"\tDescription: " + Description;

    }

    #endregion
}
}
