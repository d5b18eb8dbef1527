namespace DirectoryMonitorService {
	using System.Data.Linq;
	using System.Reflection;
	
	
	[global::System.Data.Linq.Mapping.DatabaseAttribute(Name="TALVITRAData")]
	public class DBAccessDataContext : System.Data.Linq.DataContext {
		
		private static System.Data.Linq.Mapping.MappingSource mappingSource = new System.Data.Linq.Mapping.AttributeMappingSource();
		
		public DBAccessDataContext() : 
				base(global::DirectoryMonitorService.Properties.Settings.Default.TALVITRADataConnectionString, mappingSource) {
		}
		
		public DBAccessDataContext(string connection) : 
				base(connection, mappingSource) {
		}
		
		public DBAccessDataContext(System.Data.IDbConnection connection) : 
				base(connection, mappingSource) {
		}
		
		public DBAccessDataContext(string connection, System.Data.Linq.Mapping.MappingSource mappingSource) : 
				base(connection, mappingSource) {
		}
		
		public DBAccessDataContext(System.Data.IDbConnection connection, System.Data.Linq.Mapping.MappingSource mappingSource) : 
				base(connection, mappingSource) {
		}
		
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.sp_InsertTALVITRAData_ENG")]
		public int sp_InsertTALVITRAData_ENG([global::System.Data.Linq.Mapping.ParameterAttribute(Name="Timestamp", DbType="DateTime")] System.Nullable<System.DateTime> timestamp, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="NodeID", DbType="Int")] System.Nullable<int> nodeID, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Data", DbType="Real")] System.Nullable<float> data, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="AddDiagnostic", DbType="Bit")] System.Nullable<bool> addDiagnostic, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Sequence", DbType="TinyInt")] System.Nullable<byte> sequence, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="RSSI", DbType="SmallInt")] System.Nullable<short> rSSI, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="RXPercent", DbType="TinyInt")] System.Nullable<byte> rXPercent, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="UnitStr", DbType="NVarChar(50)")] string unitStr, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Inserted", DbType="Bit")] ref System.Nullable<bool> inserted) {
			IExecuteResult result = this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), timestamp, nodeID, data, addDiagnostic, sequence, rSSI, rXPercent, unitStr, inserted);
			inserted = ((System.Nullable<bool>)(result.GetParameterValue(8)));
			return ((int)(result.ReturnValue));
		}
		
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.sp_InsertTALVITRADataExtended_ENG")]
		public int sp_InsertTALVITRADataExtended_ENG([global::System.Data.Linq.Mapping.ParameterAttribute(Name="Timestamp", DbType="DateTime")] System.Nullable<System.DateTime> timestamp, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="NodeID", DbType="Int")] System.Nullable<int> nodeID, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Data", DbType="Real")] System.Nullable<float> data, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="BatteryStatus", DbType="TinyInt")] System.Nullable<byte> batteryStatus, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Health1", DbType="TinyInt")] System.Nullable<byte> health1, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Error1", DbType="TinyInt")] System.Nullable<byte> error1, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Error2", DbType="TinyInt")] System.Nullable<byte> error2, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Error3", DbType="TinyInt")] System.Nullable<byte> error3, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="AddDiagnostic", DbType="Bit")] System.Nullable<bool> addDiagnostic, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Sequence", DbType="TinyInt")] System.Nullable<byte> sequence, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="RSSI", DbType="SmallInt")] System.Nullable<short> rSSI, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="RXPercent", DbType="TinyInt")] System.Nullable<byte> rXPercent, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="UnitStr", DbType="NVarChar(50)")] string unitStr, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="Inserted", DbType="Bit")] ref System.Nullable<bool> inserted) {
			IExecuteResult result = this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), timestamp, nodeID, data, batteryStatus, health1, error1, error2, error3, addDiagnostic, sequence, rSSI, rXPercent, unitStr, inserted);
			inserted = ((System.Nullable<bool>)(result.GetParameterValue(13)));
			return ((int)(result.ReturnValue));
		}
	}
}
#pragma warning restore 1591
