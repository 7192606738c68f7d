Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Reflection
Imports System.Linq.Expressions
Imports System.Runtime.Serialization

''' <summary>
''' Data context whose methods each map one stored procedure. Nullable arguments let a caller pass
''' Nothing, which reaches the procedure as SQL NULL.
''' </summary>
<System.Data.Linq.Mapping.DatabaseAttribute(Name:="BXCMS")>  _
Public Class BXCMSDataContext
	Inherits System.Data.Linq.DataContext
	
	''' <summary>
	''' Shared, so every context built by the first two constructors reuses one
	''' AttributeMappingSource and the attribute mapping for this type is built once rather than per
	''' context.
	''' </summary>
	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = new System.Data.Linq.Mapping.AttributeMappingSource
	
  ''' <summary>
  ''' None of the constructors adds instance state. Every stored procedure method below relies only
  ''' on the connection, mapping source and command settings that DataContext holds, so each method
  ''' behaves the same whichever overload built the context.
  ''' </summary>
  Public Sub New(ByVal connection As String)
		' DataContext accepts a connection string, a server name or a database file path in this
		' argument, and creates its own connection from it.
		MyBase.New(connection, mappingSource)
  End Sub
		
  ''' <summary>
  ''' The context runs its commands on this connection object, so its provider and connection string
  ''' decide which database receives the procedure calls.
  ''' </summary>
  Public Sub New(ByVal connection As System.Data.IDbConnection)
		MyBase.New(connection, mappingSource)
  End Sub
		
  ''' <summary>
  ''' Inside this constructor the parameter named mappingSource shadows the shared field, so the
  ''' caller's mapping source is used and the shared one is ignored.
  ''' </summary>
  Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		' Another MappingSource, for example an XmlMappingSource, then supplies the procedure,
		' parameter and column names for this context in place of the attributes declared in this
		' file.
		MyBase.New(connection, mappingSource)
  End Sub
		
  ''' <summary>
  ''' This overload overrides the shared mapping source in the same way as the string overload
  ''' above, and uses the caller's connection object as it is.
  ''' </summary>
  Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
  End Sub
		
	''' <summary>
	''' Without a Name on ParameterAttribute, the VB parameter name becomes the SQL parameter name.
	''' Renaming content_id or modUser therefore breaks the call even though the VB code still
	''' compiles.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_content_delete")>  _
	Public Function sp_content_delete(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal content_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' ExecuteMethodCall reads the Function and Parameter attributes of the method it is given,
		' so the argument values must be listed in the same order as that method's parameters.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), content_id, modUser)
		' ReturnValue is typed Object, so Option Strict On requires this explicit conversion. The
		' status code goes back to the caller unchecked, and a nonzero value raises no exception
		' here.
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' The ByRef content_id is an in/out parameter: its value is sent in, and whatever the
	''' procedure writes back is copied into the caller's variable after the call.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_content_update")>  _
	Public Function sp_content_update(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef content_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal box_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal content_desc As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(MAX)")> ByVal content_text As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="DateTime")> ByVal expire_dt As System.Nullable(Of DateTime), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' ExecuteMethodCall receives the value content_id holds at this moment, so the procedure
		' sees the caller's input. The caller's variable changes only when the next statement
		' copies the output back; a caller holding 5 whose procedure sets the parameter to 9 ends
		' up holding 9.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), content_id, box_id, content_desc, content_text, expire_dt, modUser)
		' Index 0 is the position of content_id in the argument list; if the parameters are
		' reordered, this index has to follow.
		content_id = CType(result.GetParameterValue(0),System.Nullable(Of Integer))
		' For this non-query call, ReturnValue is the integer the procedure returns with RETURN,
		' not a count of rows.
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' The FunctionAttribute Name must match the stored procedure exactly as it is spelled in the
	''' database; the VB method name takes no part in that lookup.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_contentbox_activatiton")>  _
	Public Function sp_contentbox_activatiton(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal box_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isActive As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' A Boolean argument goes out as a Bit: True as 1, False as 0 and Nothing as NULL, so the
		' procedure can tell an unset flag apart from False.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), box_id, isActive, modUser)
		' The procedure's status passes straight through; callers decide what a given code means.
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' The dbo prefix in Name is sent as part of the procedure name, so the call targets the dbo
	''' schema rather than the connecting login's default schema.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_contentbox_delete")>  _
	Public Function sp_contentbox_delete(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal box_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' Both arguments are ByVal, so nothing is read back from the command afterwards, and the
		' status code is the only output.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), box_id, modUser)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' The rows come back as an ISingleResult that can be enumerated only once. Copy it to a list
	''' when it has to be read more than once.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_contentbox_select")>  _
	Public Function sp_contentbox_select(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal box_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isActive As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal site_id As System.Nullable(Of Integer)) As ISingleResult(Of sp_contentbox_selectResult)
		' The command runs inside this call, but rows become sp_contentbox_selectResult objects
		' only as the caller enumerates the returned sequence. Each object is filled through its
		' Storage fields.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), box_id, isActive, site_id)
		' The conversion only changes the static type of the object that ExecuteMethodCall built,
		' so that object's own ReturnValue property still carries the procedure's RETURN status
		' next to the rows.
		Return CType(result.ReturnValue,ISingleResult(Of sp_contentbox_selectResult))
	End Function
	
	''' <summary>
	''' The other update methods follow the same shape: the ByRef key comes first, the remaining
	''' column values and modUser follow, and the Integer status is returned.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_contentbox_update")>  _
	Public Function sp_contentbox_update(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef box_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal site_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal box_name As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(1000)")> ByVal box_desc As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(1024)")> ByVal box_relative_url As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' Values are paired with the ParameterAttribute list by position only. Swapping box_name
		' and box_desc here would still compile, and each string would be sent under the other's
		' parameter name.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), box_id, site_id, box_name, box_desc, box_relative_url, modUser)
		' The assignment always runs, so the caller's original box_id is replaced even when it
		' went in holding a value. Copy it first if it is still needed.
		box_id = CType(result.GetParameterValue(0),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_site_activation")>  _
	Public Function sp_site_activation(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal site_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isActive As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' Passing Nothing for isActive sends NULL rather than False; how a NULL flag is handled is
		' left to the procedure's own code.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), site_id, isActive, modUser)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_site_delete")>  _
	Public Function sp_site_delete(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal site_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' Nothing for site_id still results in a call with a NULL id. This method has no guard of
		' its own, so any check for a missing id must happen in the procedure or in the caller.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), site_id, modUser)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_useraccount_activation")>  _
	Public Function sp_useraccount_activation(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal account_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isActive As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' account_id is an Int parameter here and in the select and update methods, matching the
		' Int NOT NULL account_id column of sp_useraccount_selectResult.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), account_id, isActive, modUser)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_useraccount_delete")>  _
	Public Function sp_useraccount_delete(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal account_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' Unlike in the update method, account_id is ByVal here, so no value is copied back after
		' the call.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), account_id, modUser)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' The DbType lengths size the SQL parameters, so keep them in step with the procedure
	''' definitions when those change.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_useraccount_update")>  _
	Public Function sp_useraccount_update(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef account_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal account_uid As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(50)")> ByVal account_pwd As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isAdmin As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(MAX)")> ByVal site_str As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' Every argument, account_pwd included, is sent exactly as passed; this method transforms
		' nothing before the call.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), account_id, account_uid, account_pwd, isAdmin, site_str, modUser)
		' Index 0 again refers to account_id, the first parameter. The other five parameters are
		' ByVal and are not read back.
		account_id = CType(result.GetParameterValue(0),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' item_id is a Long to match BigInt. object_name is non-Unicode VarChar(500), unlike the
	''' NVarChar parameters used elsewhere.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_actionhistory_select")>  _
	Public Function sp_actionhistory_select(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal item_id As System.Nullable(Of Long), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(500)")> ByVal object_name As String) As ISingleResult(Of sp_actionhistory_selectResult)
		' object_name is sent together with item_id. The rows come back as
		' sp_actionhistory_selectResult, whose modUser, modDT and action_desc columns are mapped
		' as NOT NULL.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), item_id, object_name)
		Return CType(result.ReturnValue,ISingleResult(Of sp_actionhistory_selectResult))
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_actionhistory_user_select")>  _
	Public Function sp_actionhistory_user_select(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As ISingleResult(Of sp_actionhistory_user_selectResult)
		' This method takes a single filter. The returned sp_actionhistory_user_selectResult rows
		' differ from the per-item history rows in their first column.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), modUser)
		Return CType(result.ReturnValue,ISingleResult(Of sp_actionhistory_user_selectResult))
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_useraccount_select")>  _
	Public Function sp_useraccount_select(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal account_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal account_uid As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal account_pwd As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isActive As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isAdmin As System.Nullable(Of Boolean)) As ISingleResult(Of sp_useraccount_selectResult)
		' All five filters are sent as given. When each one is Nothing, every parameter is NULL,
		' and which rows come back then depends on how the procedure treats NULL filters.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), account_id, account_uid, account_pwd, isActive, isAdmin)
		Return CType(result.ReturnValue,ISingleResult(Of sp_useraccount_selectResult))
	End Function
	
	''' <summary>
	''' These parameters carry an explicit Name, so the SQL parameter names come from the attribute
	''' and not from the VB names. Both Name values must match the procedure's parameter names as
	''' spelled there.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_sitesettings_update")>  _
	Public Function sp_sitesettings_update(<System.Data.Linq.Mapping.ParameterAttribute(Name:="ApplicationPath", DbType:="NVarChar(1024)")> ByVal applicationPath As String, <System.Data.Linq.Mapping.ParameterAttribute(Name:="PhysicalAppliationPath", DbType:="NVarChar(1024)")> ByVal physicalAppliationPath As String) As Integer
		' Unlike the other modifying methods, this one takes no key and no modUser; it sends just
		' the two paths and returns the status.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), applicationPath, physicalAppliationPath)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' site_max_file_size is sent as BigInt, so values above Integer.MaxValue (2,147,483,647) still
	''' fit.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_site_update")>  _
	Public Function sp_site_update(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef site_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal site_name As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(1024)")> ByVal site_url_prev As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(1024)")> ByVal site_url_prod As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(1024)")> ByVal site_svc_prev As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(1024)")> ByVal site_svc_prod As String, <System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal site_max_file_size As System.Nullable(Of Long), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' The eight arguments follow the method's parameter order. site_id, the ByRef key, must
		' stay first so that the read-back on the next line finds it at index 0.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), site_id, site_name, site_url_prev, site_url_prod, site_svc_prev, site_svc_prod, site_max_file_size, modUser)
		' After the call, the caller's site_id holds the procedure's output value instead of the
		' id that was passed in.
		site_id = CType(result.GetParameterValue(0),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_site_select")>  _
	Public Function sp_site_select(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal site_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal isActive As System.Nullable(Of Boolean), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal account_id As System.Nullable(Of Integer)) As ISingleResult(Of sp_site_selectResult)
		' account_id is an extra filter here. In the result type, account_id and the role flags
		' isSiteAdmin, isPublisher and isDeployer are all Nullable, so rows can come back with
		' them NULL.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), site_id, isActive, account_id)
		Return CType(result.ReturnValue,ISingleResult(Of sp_site_selectResult))
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_content_select")>  _
	Public Function sp_content_select(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal content_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal box_id As System.Nullable(Of Integer)) As ISingleResult(Of sp_content_selectResult)
		' Both Int filters may be Nothing. The rows map to sp_content_selectResult, which also
		' carries box_relative_url alongside the content columns.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), content_id, box_id)
		Return CType(result.ReturnValue,ISingleResult(Of sp_content_selectResult))
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_content_status_change")>  _
	Public Function sp_content_status_change(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal content_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal action_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="NVarChar(255)")> ByVal modUser As String) As Integer
		' action_id is sent as a plain Int; the method does not check it against any set of values
		' before the call.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), content_id, action_id, modUser)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' isDeploy is declared Int, not Bit, so any integer the caller passes reaches the procedure
	''' unchanged.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_content_delivery")>  _
	Public Function sp_content_delivery(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal box_id As System.Nullable(Of Integer), <System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal isDeploy As System.Nullable(Of Integer)) As ISingleResult(Of sp_content_deliveryResult)
		' Rows map to sp_content_deliveryResult, which pairs each content_id and its text with
		' path_original and path_new strings of up to 2048 characters.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), box_id, isDeploy)
		Return CType(result.ReturnValue,ISingleResult(Of sp_content_deliveryResult))
	End Function
	
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.sp_content_expire")>  _
	Public Function sp_content_expire() As ISingleResult(Of sp_content_expireResult)
		' With no parameters, only the context and the MethodInfo are passed. Adding a parameter
		' to the procedure means adding it to the signature and to this argument list together.
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo))
		' Each row is materialized as sp_content_expireResult, whose expire_dt is Nullable, so a
		' NULL expiry date comes back as Nothing.
		Return CType(result.ReturnValue,ISingleResult(Of sp_content_expireResult))
	End Function
    ''' <summary>
    ''' The parameterless constructor reads the "BXCMS" entry from the configuration file's
    ''' connectionStrings section and opens it through the ADO.NET provider that its providerName
    ''' names (System.Data.SqlClient when it names none). If that entry is absent, the lookup yields
    ''' Nothing and ToString throws before any database work.
    ''' </summary>
    Public Sub New()
        ' MyBase.New must be the first statement of a constructor, so the connection is built
        ' inside its argument by the Shared NewConnection. The one-argument base constructor is
        ' called here, so the shared mappingSource field is not passed.
        MyBase.New(NewConnection(System.Configuration.ConfigurationManager.ConnectionStrings("BXCMS")))
        ' The timeout is in seconds, so 3600 lets a single command run for up to one hour. Only
        ' this constructor sets it; contexts built by the other constructors keep the DataContext
        ' default.
        Me.CommandTimeout = 3600
    End Sub

    ''' <summary>
    ''' It is Shared because it runs inside the MyBase.New argument, before the instance exists,
    ''' where instance members cannot be used.
    ''' </summary>
    Private Shared Function NewConnection(ByVal setting As System.Configuration.ConnectionStringSettings) As System.Data.Common.DbConnection
        ' ToString on ConnectionStringSettings returns its ConnectionString value.
        Dim connectionString As String = setting.ToString()
        ' An empty or missing providerName falls back to System.Data.SqlClient. A name that is not
        ' a registered provider makes GetFactory throw, so the context is never constructed.
        Dim connection As System.Data.Common.DbConnection = System.Data.Common.DbProviderFactories.GetFactory(If(String.IsNullOrEmpty(setting.ProviderName), "System.Data.SqlClient", setting.ProviderName)).CreateConnection()
        ' CreateConnection returns a connection with no connection string, so it is set here. The
        ' connection is left closed, and the DataContext opens it when a command runs.
        connection.ConnectionString = connectionString
        Return connection
    End Function
End Class

''' <summary>
''' Row type for sp_contentbox_select. No column Name is given, so LINQ to SQL matches result
''' columns to these properties by property name, and each property name must equal a column name
''' the procedure returns.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_contentbox_selectResult

    ''' <summary>
    ''' Each Storage value names one of these fields. LINQ to SQL writes the field directly when
    ''' reading rows, so the setters do not run during materialization, and renaming a field means
    ''' updating its Storage too.
    ''' </summary>
    Private _box_id As Integer

    ''' <summary>
    ''' A plain String field; whether the column may be NULL is stated by CanBeNull on its property,
    ''' not by the field type.
    ''' </summary>
    Private _box_name As String

    Private _box_relative_url As String

    Private _box_desc As String

    ''' <summary>
    ''' Boolean rather than Nullable(Of Boolean) because the column is Bit NOT NULL;
    ''' sp_site_selectResult declares its isActive as Nullable instead.
    ''' </summary>
    Private _isActive As Boolean

    Private _site_id As Integer

    Private _ContentCount As System.Nullable(Of Integer)

    Private _PreviewContentCount As System.Nullable(Of Integer)

    Private _DeployedContentCount As System.Nullable(Of Integer)

    Private _modUser As String

    Private _modDT As System.Nullable(Of Date)

    ''' <summary>
    ''' LINQ to SQL needs this parameterless constructor to create an object for each row before it
    ''' fills the fields. DataContractSerializer does not run it when deserializing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' DataMember Order fixes the element order when the object is serialized. The property name is
    ''' also the serialized name, so renaming a property changes the data contract.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property box_id() As Integer
        Get
            Return Me._box_id
        End Get
        Set(ByVal value As Integer)
            ' Comparing and then assigning has the same result as assigning directly. The setter
            ' raises no change notification, so the check only skips rewriting an equal value.
            If ((Me._box_id = value) _
                        = False) Then
                Me._box_id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' For strings, CanBeNull:=False is what declares the column non-nullable, because String has
    ''' no separate non-nullable form.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_name", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property box_name() As String
        Get
            ' The getter returns the field as stored, with no trimming or default, so a row read
            ' from the database gives back exactly the column text.
            Return Me._box_name
        End Get
        Set(ByVal value As String)
            ' String.Equals treats two Nothing values as equal and compares ordinally, so "Box"
            ' and "box" count as different.
            If (String.Equals(Me._box_name, value) = False) Then
                Me._box_name = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' CanBeNull:=False and NOT NULL mark box_relative_url as required, unlike box_desc below,
    ''' which has neither and so accepts Nothing.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_relative_url", DbType:="NVarChar(1024) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property box_relative_url() As String
        Get
            Return Me._box_relative_url
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._box_relative_url, value) = False) Then
                Me._box_relative_url = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_desc", DbType:="NVarChar(1000)")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property box_desc() As String
        Get
            Return Me._box_desc
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._box_desc, value) = False) Then
                Me._box_desc = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isActive", DbType:="Bit NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=5)> _
    Public Property isActive() As Boolean
        Get
            Return Me._isActive
        End Get
        Set(ByVal value As Boolean)
            If ((Me._isActive = value) _
                        = False) Then
                Me._isActive = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Int NOT NULL, so a plain Integer field suffices, and it holds 0 until a row fills it.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=6)> _
    Public Property site_id() As Integer
        Get
            Return Me._site_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._site_id = value) _
                        = False) Then
                Me._site_id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The counts are Nullable, so a NULL from the procedure arrives as Nothing rather than 0.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ContentCount", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=7)> _
    Public Property ContentCount() As System.Nullable(Of Integer)
        Get
            Return Me._ContentCount
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            ' Equals is used instead of = because in VB, comparing Nullable values with = yields
            ' Nothing when either side is Nothing. Equals returns True when both are Nothing.
            If (Me._ContentCount.Equals(value) = False) Then
                Me._ContentCount = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PreviewContentCount", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=8)> _
    Public Property PreviewContentCount() As System.Nullable(Of Integer)
        Get
            Return Me._PreviewContentCount
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            ' Nullable(Of Integer).Equals checks HasValue first, so a stored Nothing compared with
            ' 0 is unequal and the assignment happens.
            If (Me._PreviewContentCount.Equals(value) = False) Then
                Me._PreviewContentCount = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DeployedContentCount", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=9)> _
    Public Property DeployedContentCount() As System.Nullable(Of Integer)
        Get
            Return Me._DeployedContentCount
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._DeployedContentCount.Equals(value) = False) Then
                Me._DeployedContentCount = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modUser", DbType:="VarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=10)> _
    Public Property modUser() As String
        Get
            Return Me._modUser
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._modUser, value) = False) Then
                Me._modUser = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Here modDT is Nullable because this column allows NULL, unlike modDT in the history result
    ''' types.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modDT", DbType:="DateTime")> _
    <System.Runtime.Serialization.DataMember(Order:=11)> _
    Public Property modDT() As System.Nullable(Of Date)
        Get
            Return Me._modDT
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If (Me._modDT.Equals(value) = False) Then
                Me._modDT = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_actionhistory_select. Columns are matched to properties by name, and the
''' DataMember order follows the same column order.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_actionhistory_selectResult

    ''' <summary>
    ''' The mapping declares this column NVarChar(255) NOT NULL with CanBeNull False on its
    ''' property, so the property is not expected to hold Nothing after a row is read.
    ''' </summary>
    Private _modUser As String

    ''' <summary>
    ''' A plain Date, which holds Date.MinValue until a row fills it.
    ''' </summary>
    Private _modDT As Date

    Private _action_desc As String

    ''' <summary>
    ''' history_note is the one column of this type declared without NOT NULL, so it may come back
    ''' as Nothing.
    ''' </summary>
    Private _history_note As String

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modUser", DbType:="NVarChar(255) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property modUser() As String
        Get
            Return Me._modUser
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._modUser, value) = False) Then
                Me._modUser = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The column is NOT NULL, so modDT is a plain Date; a NULL in this column could not be
    ''' represented by the property.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modDT", DbType:="DateTime NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property modDT() As Date
        Get
            Return Me._modDT
        End Get
        Set(ByVal value As Date)
            ' Date equality compares Ticks only, so two values with the same ticks but a different
            ' Kind count as equal and the field is not rewritten.
            If ((Me._modDT = value) _
                        = False) Then
                Me._modDT = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_action_desc", DbType:="NVarChar(255) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property action_desc() As String
        Get
            Return Me._action_desc
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._action_desc, value) = False) Then
                Me._action_desc = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_history_note", DbType:="NVarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property history_note() As String
        Get
            Return Me._history_note
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._history_note, value) = False) Then
                Me._history_note = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_actionhistory_user_select. It has activity_desc where the per-item history type
''' has modUser; the remaining three columns match that type.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_actionhistory_user_selectResult

    ''' <summary>
    ''' Declared NVarChar(396) without NOT NULL, so activity_desc may be Nothing, whereas modUser in
    ''' the per-item history type is mapped as non-nullable.
    ''' </summary>
    Private _activity_desc As String

    Private _modDT As Date

    Private _action_desc As String

    Private _history_note As String

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_activity_desc", DbType:="NVarChar(396)")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property activity_desc() As String
        Get
            Return Me._activity_desc
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._activity_desc, value) = False) Then
                Me._activity_desc = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modDT", DbType:="DateTime NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property modDT() As Date
        Get
            Return Me._modDT
        End Get
        Set(ByVal value As Date)
            ' This is the same ticks-only comparison as the per-item history modDT.
            If ((Me._modDT = value) _
                        = False) Then
                Me._modDT = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_action_desc", DbType:="NVarChar(255) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property action_desc() As String
        Get
            Return Me._action_desc
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._action_desc, value) = False) Then
                Me._action_desc = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_history_note", DbType:="NVarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property history_note() As String
        Get
            Return Me._history_note
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._history_note, value) = False) Then
                Me._history_note = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_useraccount_select. Columns are matched to properties by name.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_useraccount_selectResult

    ''' <summary>
    ''' Int NOT NULL, so a plain Integer, unlike account_id in sp_site_selectResult, which is
    ''' Nullable.
    ''' </summary>
    Private _account_id As Integer

    ''' <summary>
    ''' The select method takes account_pwd as a filter, but this row type has no password column;
    ''' only account_uid is returned alongside the id.
    ''' </summary>
    Private _account_uid As String

    ''' <summary>
    ''' isAdmin and isActive are both Bit NOT NULL, so they are plain Booleans that hold False until
    ''' a row fills them.
    ''' </summary>
    Private _isAdmin As Boolean

    Private _isActive As Boolean

    Private _modUser As String

    Private _modDT As System.Nullable(Of Date)

    ''' <summary>
    ''' SiteCounter and ActionCounter are Nullable Int, so a NULL count comes back as Nothing rather
    ''' than 0.
    ''' </summary>
    Private _SiteCounter As System.Nullable(Of Integer)

    Private _ActionCounter As System.Nullable(Of Integer)

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_account_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property account_id() As Integer
        Get
            Return Me._account_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._account_id = value) _
                        = False) Then
                Me._account_id = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_account_uid", DbType:="NVarChar(255) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property account_uid() As String
        Get
            Return Me._account_uid
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._account_uid, value) = False) Then
                Me._account_uid = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isAdmin", DbType:="Bit NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property isAdmin() As Boolean
        Get
            Return Me._isAdmin
        End Get
        Set(ByVal value As Boolean)
            If ((Me._isAdmin = value) _
                        = False) Then
                Me._isAdmin = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isActive", DbType:="Bit NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property isActive() As Boolean
        Get
            Return Me._isActive
        End Get
        Set(ByVal value As Boolean)
            If ((Me._isActive = value) _
                        = False) Then
                Me._isActive = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modUser", DbType:="NVarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=5)> _
    Public Property modUser() As String
        Get
            Return Me._modUser
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._modUser, value) = False) Then
                Me._modUser = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modDT", DbType:="DateTime")> _
    <System.Runtime.Serialization.DataMember(Order:=6)> _
    Public Property modDT() As System.Nullable(Of Date)
        Get
            Return Me._modDT
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            ' Nullable.Equals treats two Nothing values as equal and Nothing against a set date as
            ' unequal, so only a real change is assigned.
            If (Me._modDT.Equals(value) = False) Then
                Me._modDT = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_SiteCounter", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=7)> _
    Public Property SiteCounter() As System.Nullable(Of Integer)
        Get
            Return Me._SiteCounter
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._SiteCounter.Equals(value) = False) Then
                Me._SiteCounter = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ActionCounter", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=8)> _
    Public Property ActionCounter() As System.Nullable(Of Integer)
        Get
            Return Me._ActionCounter
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._ActionCounter.Equals(value) = False) Then
                Me._ActionCounter = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_site_select. Columns are matched to properties by name.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_site_selectResult

    Private _site_id As Integer

    Private _site_name As String

    ''' <summary>
    ''' site_url_prev, site_url_prod, site_svc_prev and site_svc_prod each map an NVarChar(1024)
    ''' column, the same size as the matching sp_site_update parameters.
    ''' </summary>
    Private _site_url_prev As String

    Private _site_url_prod As String

    Private _site_svc_prev As String

    Private _site_svc_prod As String

    ''' <summary>
    ''' Nullable(Of Long) matches the BigInt column, the same 64-bit width as the site_max_file_size
    ''' parameter of sp_site_update.
    ''' </summary>
    Private _site_max_file_size As System.Nullable(Of Long)

    ''' <summary>
    ''' Unlike the content-box and user-account rows, isActive here is Nullable(Of Boolean), so a
    ''' site row can report NULL instead of True or False.
    ''' </summary>
    Private _isActive As System.Nullable(Of Boolean)

    Private _BoxCounter As System.Nullable(Of Integer)

    ''' <summary>
    ''' account_id and the three role flags below map nullable columns, so each may be Nothing in a
    ''' returned row.
    ''' </summary>
    Private _account_id As System.Nullable(Of Integer)

    Private _isSiteAdmin As System.Nullable(Of Boolean)

    Private _isPublisher As System.Nullable(Of Boolean)

    Private _isDeployer As System.Nullable(Of Boolean)

    ''' <summary>
    ''' modUser and modDT are both nullable columns here, as in the content-box and content rows.
    ''' </summary>
    Private _modUser As String

    Private _modDT As System.Nullable(Of Date)

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property site_id() As Integer
        Get
            Return Me._site_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._site_id = value) _
                        = False) Then
                Me._site_id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' site_name is the only String column of this type marked CanBeNull False; the URL and service
    ''' strings may all be Nothing.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_name", DbType:="NVarChar(255) NOT NULL", CanBeNull:=False)> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property site_name() As String
        Get
            Return Me._site_name
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._site_name, value) = False) Then
                Me._site_name = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_url_prev", DbType:="NVarChar(1024)")> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property site_url_prev() As String
        Get
            Return Me._site_url_prev
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._site_url_prev, value) = False) Then
                Me._site_url_prev = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_url_prod", DbType:="NVarChar(1024)")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property site_url_prod() As String
        Get
            Return Me._site_url_prod
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._site_url_prod, value) = False) Then
                Me._site_url_prod = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_svc_prev", DbType:="NVarChar(1024)")> _
    <System.Runtime.Serialization.DataMember(Order:=5)> _
    Public Property site_svc_prev() As String
        Get
            Return Me._site_svc_prev
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._site_svc_prev, value) = False) Then
                Me._site_svc_prev = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_svc_prod", DbType:="NVarChar(1024)")> _
    <System.Runtime.Serialization.DataMember(Order:=6)> _
    Public Property site_svc_prod() As String
        Get
            Return Me._site_svc_prod
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._site_svc_prod, value) = False) Then
                Me._site_svc_prod = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_site_max_file_size", DbType:="BigInt")> _
    <System.Runtime.Serialization.DataMember(Order:=7)> _
    Public Property site_max_file_size() As System.Nullable(Of Long)
        Get
            Return Me._site_max_file_size
        End Get
        Set(ByVal value As System.Nullable(Of Long))
            ' Nullable(Of Long).Equals compares the contained values, so 1048576 against 1048576
            ' skips the assignment, while Nothing against 1048576 performs it.
            If (Me._site_max_file_size.Equals(value) = False) Then
                Me._site_max_file_size = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isActive", DbType:="Bit")> _
    <System.Runtime.Serialization.DataMember(Order:=8)> _
    Public Property isActive() As System.Nullable(Of Boolean)
        Get
            Return Me._isActive
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            ' For this three-state flag, the Equals check treats Nothing, False and True as three
            ' different values.
            If (Me._isActive.Equals(value) = False) Then
                Me._isActive = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BoxCounter", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=9)> _
    Public Property BoxCounter() As System.Nullable(Of Integer)
        Get
            Return Me._BoxCounter
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._BoxCounter.Equals(value) = False) Then
                Me._BoxCounter = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_account_id", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=10)> _
    Public Property account_id() As System.Nullable(Of Integer)
        Get
            Return Me._account_id
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._account_id.Equals(value) = False) Then
                Me._account_id = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isSiteAdmin", DbType:="Bit")> _
    <System.Runtime.Serialization.DataMember(Order:=11)> _
    Public Property isSiteAdmin() As System.Nullable(Of Boolean)
        Get
            Return Me._isSiteAdmin
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._isSiteAdmin.Equals(value) = False) Then
                Me._isSiteAdmin = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isPublisher", DbType:="Bit")> _
    <System.Runtime.Serialization.DataMember(Order:=12)> _
    Public Property isPublisher() As System.Nullable(Of Boolean)
        Get
            Return Me._isPublisher
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._isPublisher.Equals(value) = False) Then
                Me._isPublisher = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isDeployer", DbType:="Bit")> _
    <System.Runtime.Serialization.DataMember(Order:=13)> _
    Public Property isDeployer() As System.Nullable(Of Boolean)
        Get
            Return Me._isDeployer
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._isDeployer.Equals(value) = False) Then
                Me._isDeployer = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modUser", DbType:="NVarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=14)> _
    Public Property modUser() As String
        Get
            Return Me._modUser
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._modUser, value) = False) Then
                Me._modUser = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modDT", DbType:="DateTime")> _
    <System.Runtime.Serialization.DataMember(Order:=15)> _
    Public Property modDT() As System.Nullable(Of Date)
        Get
            Return Me._modDT
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If (Me._modDT.Equals(value) = False) Then
                Me._modDT = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_content_select. Columns are matched to properties by name.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_content_selectResult

    ''' <summary>
    ''' content_id and box_id are both Int NOT NULL, so the two keys are mapped as plain Integers.
    ''' </summary>
    Private _content_id As Integer

    Private _box_id As Integer

    Private _content_desc As String

    Private _content_text As String

    ''' <summary>
    ''' isDefault, isPublished and isDeployed are Bit NOT NULL columns held in plain Booleans, which
    ''' hold False before a row fills them.
    ''' </summary>
    Private _isDefault As Boolean

    Private _isPublished As Boolean

    Private _isDeployed As Boolean

    ''' <summary>
    ''' expire_dt maps a nullable DateTime column, so a NULL expire_dt arrives as Nothing.
    ''' </summary>
    Private _expire_dt As System.Nullable(Of Date)

    Private _modUser As String

    Private _modDT As System.Nullable(Of Date)

    ''' <summary>
    ''' DefaultContentForBox is a nullable Int column, separate from the isDefault flag above.
    ''' </summary>
    Private _DefaultContentForBox As System.Nullable(Of Integer)

    ''' <summary>
    ''' box_relative_url here is NVarChar(1024) without NOT NULL, unlike the same-named column in
    ''' sp_contentbox_selectResult, so it may be Nothing.
    ''' </summary>
    Private _box_relative_url As String

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_content_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property content_id() As Integer
        Get
            Return Me._content_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._content_id = value) _
                        = False) Then
                Me._content_id = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property box_id() As Integer
        Get
            Return Me._box_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._box_id = value) _
                        = False) Then
                Me._box_id = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_content_desc", DbType:="NVarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property content_desc() As String
        Get
            Return Me._content_desc
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._content_desc, value) = False) Then
                Me._content_desc = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' NVarChar(MAX) has no fixed length in the mapping, so content_text is limited only by what
    ''' the database column holds.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_content_text", DbType:="NVarChar(MAX)")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property content_text() As String
        Get
            Return Me._content_text
        End Get
        Set(ByVal value As String)
            ' String.Equals compares a long content_text character by character when the lengths
            ' match, so the setter's cost grows with the text length.
            If (String.Equals(Me._content_text, value) = False) Then
                Me._content_text = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isDefault", DbType:="Bit NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=5)> _
    Public Property isDefault() As Boolean
        Get
            Return Me._isDefault
        End Get
        Set(ByVal value As Boolean)
            If ((Me._isDefault = value) _
                        = False) Then
                Me._isDefault = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isPublished", DbType:="Bit NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=6)> _
    Public Property isPublished() As Boolean
        Get
            Return Me._isPublished
        End Get
        Set(ByVal value As Boolean)
            If ((Me._isPublished = value) _
                        = False) Then
                Me._isPublished = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_isDeployed", DbType:="Bit NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=7)> _
    Public Property isDeployed() As Boolean
        Get
            Return Me._isDeployed
        End Get
        Set(ByVal value As Boolean)
            If ((Me._isDeployed = value) _
                        = False) Then
                Me._isDeployed = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_expire_dt", DbType:="DateTime")> _
    <System.Runtime.Serialization.DataMember(Order:=8)> _
    Public Property expire_dt() As System.Nullable(Of Date)
        Get
            Return Me._expire_dt
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If (Me._expire_dt.Equals(value) = False) Then
                Me._expire_dt = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modUser", DbType:="NVarChar(255)")> _
    <System.Runtime.Serialization.DataMember(Order:=9)> _
    Public Property modUser() As String
        Get
            Return Me._modUser
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._modUser, value) = False) Then
                Me._modUser = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_modDT", DbType:="DateTime")> _
    <System.Runtime.Serialization.DataMember(Order:=10)> _
    Public Property modDT() As System.Nullable(Of Date)
        Get
            Return Me._modDT
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If (Me._modDT.Equals(value) = False) Then
                Me._modDT = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DefaultContentForBox", DbType:="Int")> _
    <System.Runtime.Serialization.DataMember(Order:=11)> _
    Public Property DefaultContentForBox() As System.Nullable(Of Integer)
        Get
            Return Me._DefaultContentForBox
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._DefaultContentForBox.Equals(value) = False) Then
                Me._DefaultContentForBox = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_relative_url", DbType:="NVarChar(1024)")> _
    <System.Runtime.Serialization.DataMember(Order:=12)> _
    Public Property box_relative_url() As String
        Get
            Return Me._box_relative_url
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._box_relative_url, value) = False) Then
                Me._box_relative_url = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_content_delivery. Columns are matched to properties by name.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_content_deliveryResult

    Private _content_id As Integer

    Private _content_text As String

    ''' <summary>
    ''' path_original and path_new are NVarChar(2048) without NOT NULL, so either may be Nothing.
    ''' </summary>
    Private _path_original As String

    Private _path_new As String

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_content_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property content_id() As Integer
        Get
            Return Me._content_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._content_id = value) _
                        = False) Then
                Me._content_id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the same NVarChar(MAX) mapping as content_text in sp_content_selectResult.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_content_text", DbType:="NVarChar(MAX)")> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property content_text() As String
        Get
            Return Me._content_text
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._content_text, value) = False) Then
                Me._content_text = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_path_original", DbType:="NVarChar(2048)")> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property path_original() As String
        Get
            Return Me._path_original
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._path_original, value) = False) Then
                Me._path_original = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_path_new", DbType:="NVarChar(2048)")> _
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property path_new() As String
        Get
            Return Me._path_new
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._path_new, value) = False) Then
                Me._path_new = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Row type for sp_content_expire. Columns are matched to properties by name.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class sp_content_expireResult

    ''' <summary>
    ''' Only the two keys and the expiry date are returned; the keys are Int NOT NULL and expire_dt
    ''' is nullable.
    ''' </summary>
    Private _content_id As Integer

    Private _box_id As Integer

    Private _expire_dt As System.Nullable(Of Date)

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_content_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property content_id() As Integer
        Get
            Return Me._content_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._content_id = value) _
                        = False) Then
                Me._content_id = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_box_id", DbType:="Int NOT NULL")> _
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property box_id() As Integer
        Get
            Return Me._box_id
        End Get
        Set(ByVal value As Integer)
            If ((Me._box_id = value) _
                        = False) Then
                Me._box_id = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_expire_dt", DbType:="DateTime")> _
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property expire_dt() As System.Nullable(Of Date)
        Get
            Return Me._expire_dt
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            ' Nothing compared with a set date is unequal, so assigning Nothing clears a stored
            ' expiry date.
            If (Me._expire_dt.Equals(value) = False) Then
                Me._expire_dt = value
            End If
        End Set
    End Property
End Class
