namespace Torvalix.BusinessObjects.Common
{
	using System;

	/// <summary>
	/// The job mode a device asks an authorization for (the job-mode sys-name). Zero is no known
	/// mode.
	/// </summary>
	public enum JobModeEnum
	{
		Scan2Home = 1,
		Copy,
		Copy2Box,
		Copy2Destination,
		Copy2DocFiling,
		Copy2Email,
		Copy2External,
		Copy2FTP,
		Copy2Factory,
		Copy2Fax,
		Copy2IC,
		Copy2IFax,
		Copy2InternetFax,
		Copy2Lan,
		Copy2SMB,
		Copy2SharedFolder,
		Copy2USB,
		Fax2InternetFax,
		HDDBackup,
		HDDRestore,
		HPImage,
		InternetFax,
		PrintEcoPrint,
		PrintFile,
		PrintFolder,
		PrintList,
		PrintNotify,
		Scan,
		Scan2DocFiling,
		Scan2Email,
		Scan2External,
		Scan2FTP,
		Scan2Factory,
		Scan2Internetfax,
		Scan2Me,
		Scan2SMB,
		Scan2SharedFolder,
		Scan2URL,
		ScanAndEmailSend,
		ScanForManagedServer,
		ServerScan,
		SignatureScan,
		UTscanSad,
		UTscanSad0Page,
		UTscanSadLight,
		UTscanSaveInMyBox,
		UTscanSaveInMyFolder,
		UTscanSaveInNetworkFolder,
		AutoFile,
	}

	/// <summary>
	/// The features a device keeps limits for (the limits' sys-name).
	/// </summary>
	public enum FeatureLimitsNameEnum
	{
		Copy,
		Print,
		DocFilingPrint,
		ListPrint,
		Scanner,
		FaxSend,
		IFaxSend,
		Fax2Send,
	}

	public enum JobStatusEnum
	{
		Created,
		Executed,
		Completed,
		Closed,
		Canceled,
	}

	/// <summary>
	/// The kinds of device job, as E_MFP_JOB_TYPE.
	/// </summary>
	public enum MfpJobEnum
	{
		Print,
		Scan,
		Copy,
		DocFiling,
	}

	/// <summary>
	/// Device events a job subscribes to.
	/// </summary>
	public enum EventEnum
	{
		IppEventEventDocumentEnd,
		IppEventEventDocumentConsumed,
	}

	/// <summary>
	/// How a scan job runs: plain, or in job-build mode, sending new parameters before the next
	/// page and prompting the user for them or for the next page.
	/// </summary>
	[Flags]
	public enum OsaCustomScan
	{
		Disable = 0,
		Enable = 1,
		SendParams = 2,
		SendParamsPrompt = 4,
		ContinuePrompt = 8,
	}

	/// <summary>
	/// The prompt shown between the pages of a custom scan: for the next page of a multi-page
	/// original, or for its back side. The values are those of the OsaCustomScan prompt flags.
	/// </summary>
	public enum ScanJobPromptEnum
	{
		Multipage = OsaCustomScan.ContinuePrompt,
		FrontBack = OsaCustomScan.SendParamsPrompt,
	}

	/// <summary>
	/// As E_OSA_ERROR_SEVERITY_TYPE.
	/// </summary>
	public enum ErrorSeverityEnum
	{
		Error,
		Warning,
	}

	/// <summary>
	/// As E_OSA_ERROR_MAINCODE_TYPE.
	/// </summary>
	public enum ErrorMainCodeEnum
	{
		SystemError,
		JobError,
		DeviceError,
	}

	/// <summary>
	/// As E_OSA_ERROR_SUBCODE_TYPE.
	/// </summary>
	public enum ErrorSubCodeEnum
	{
		General,
		InvalidArgument,
		NotSupported,
	}
}
