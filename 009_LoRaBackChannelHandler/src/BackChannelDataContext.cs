/*
 * Runs the dbo.sp_GetBackChannelData stored procedure through LINQ to SQL and turns each row it
 * returns into an sp_GetBackChannelDataResult. The class and method attributes supply the database
 * and procedure names, and the static attribute mapping source reads them. ExecuteMethodCall then
 * uses the parameter attributes of the calling method to bind DeviceID and RefTime. Each row is
 * written straight into the private field named by its column's Storage, so the property setters
 * are not used when rows are read.
 */
namespace LoRaBackChannelHandler
{
	using System.Data.Linq;
	using System.Data.Linq.Mapping;
	using System.Data;
	using System.Reflection;
	using System.Linq.Expressions;
	using System;

	[global::System.Data.Linq.Mapping.DatabaseAttribute(Name="TALVITRAData")]
	public class BackChannelDataContext : System.Data.Linq.DataContext
	{
		
		/// <summary>
		/// Every constructor that isn't given its own mapping source shares this one, which builds
		/// the model from this class's attributes.
		/// </summary>
		private static System.Data.Linq.Mapping.MappingSource mappingSource = new AttributeMappingSource();
		
		/// <summary>
		/// Takes its connection string from the application settings, and this is the constructor
		/// GetReading uses.
		/// </summary>
		public BackChannelDataContext() : 
				base(global::LoRaBackChannelHandler.Properties.Settings.Default.TALVITRADataConnectionString, mappingSource)
		{
		}
		
		public BackChannelDataContext(string connection) : 
				base(connection, mappingSource)
		{
		}
		
		public BackChannelDataContext(System.Data.IDbConnection connection) : 
				base(connection, mappingSource)
		{
		}
		
		public BackChannelDataContext(string connection, System.Data.Linq.Mapping.MappingSource mappingSource) : 
				base(connection, mappingSource)
		{
		}
		
		public BackChannelDataContext(System.Data.IDbConnection connection, System.Data.Linq.Mapping.MappingSource mappingSource) : 
				base(connection, mappingSource)
		{
		}

		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.sp_GetBackChannelData")]
		public ISingleResult<sp_GetBackChannelDataResult> sp_GetBackChannelData([global::System.Data.Linq.Mapping.ParameterAttribute(Name="DeviceID", DbType="Int")] System.Nullable<int> deviceID, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="RefTime", DbType="DateTime")] System.Nullable<System.DateTime> refTime)
		{
			// GetCurrentMethod passes this method in so that its Function and Parameter attributes
			// drive the call, which means the arguments must follow the declared parameter order.
			IExecuteResult result = this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), deviceID, refTime);
			// The rows are read from the open reader as they are enumerated, and the result can be
			// enumerated only once.
			return ((ISingleResult<sp_GetBackChannelDataResult>)(result.ReturnValue));
		}
	}
	
	/// <summary>
	/// Holds one row of the procedure's result set, and GetReading copies the values of the last
	/// row out of it.
	/// </summary>
	public class sp_GetBackChannelDataResult
	{
		
		private int _DeviceID;
		
		private float _Reading;
		
		private string _IPAddress;
		
		private string _DEV_EUI;
		
		private string _Units;
		
		private System.Nullable<int> _Precision;
		
		public sp_GetBackChannelDataResult()
		{
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DeviceID", DbType="Int NOT NULL")]
		public int DeviceID
		{
			get
			{
				return this._DeviceID;
			}
			set
			{
				if ((this._DeviceID != value))
				{
					this._DeviceID = value;
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reading", DbType="Real NOT NULL")]
		public float Reading
		{
			get
			{
				return this._Reading;
			}
			set
			{
				if ((this._Reading != value))
				{
					this._Reading = value;
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IPAddress", DbType="VarChar(20)")]
		public string IPAddress
		{
			get
			{
				return this._IPAddress;
			}
			set
			{
				if ((this._IPAddress != value))
				{
					this._IPAddress = value;
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DEV_EUI", DbType="VarChar(16)")]
		public string DEV_EUI
		{
			get
			{
				return this._DEV_EUI;
			}
			set
			{
				if ((this._DEV_EUI != value))
				{
					this._DEV_EUI = value;
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Units", DbType="NVarChar(50) NOT NULL", CanBeNull=false)]
		public string Units
		{
			get
			{
				return this._Units;
			}
			set
			{
				if ((this._Units != value))
				{
					this._Units = value;
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Precision", DbType="Int")]
		public System.Nullable<int> Precision
		{
			get
			{
				// When the column is NULL the getter returns -1, so the (int) cast in GetReading
				// doesn't throw, and GetFormattedData skips its precision rescaling for negative
				// values.
				if ((this._Precision.HasValue == true))
				{
					return this._Precision;
				}
				else
				{
					return -1;
				}
			}
			set
			{
				if ((this._Precision.HasValue && this._Precision != value))
				{
					this._Precision = value;
				}
			}
		}
	}
}
#pragma warning restore 1591
