/*
 * Models delivery targets: a stateless abstract base and an FTP variant holding one access point,
 * set by constructor or property.
 */
namespace Torvalix.BusinessObjects
{
	using System;

	public abstract class Delivery
	{
		protected Delivery()
		{
		}
	}

	public class FTPDelivery:Delivery
	{
		private Torvalix.BusinessObjects.Job.OsaFTPAccessPoint _accessPoint;

		public FTPDelivery()
		{
		}

		public FTPDelivery(Torvalix.BusinessObjects.Job.OsaFTPAccessPoint accessPoint)
		{
			_accessPoint = accessPoint;
		}

		public Torvalix.BusinessObjects.Job.OsaFTPAccessPoint AccessPoint
		{
			get
			{
				return this._accessPoint;
			}
			set
			{
				this._accessPoint = value;
			}
		}

		public override string ToString()
		{
			// Delivery does not override ToString, so the prefix is the type name.
			return base.ToString() + System.Environment.NewLine + "\tAccessPoint: " + Osa.OsaConverter.ToString(this.AccessPoint);
		}
	}
}
