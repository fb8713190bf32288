' Copies managed nodes, node groups, group memberships, services, service compositions and service
' dependencies from a WMI namespace into SQL Server tables, then gives each service a search code.
' Main first makes sure the OV_Service class has an SDSearchCode property. It then reads all six
' classes through the Get...List functions into plain holder objects, and rebuilds one table per
' class from scratch. Services whose code is missing or shorter than 20 characters get a new code,
' which goes into the service table. The same services are kept in a list, and after the SQL
' connection closes the new codes are written back to their WMI instances.
Option Strict On
Option Explicit On 

Imports System.Data
Imports System.Data.SqlClient
Imports System.Management
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Configuration
Imports System.Windows.Forms

Module Module1

    ''' <summary>
    ''' Batch size given to every WMI searcher: the number of instances WMI hands back per round
    ''' trip while a result collection is enumerated.
    ''' </summary>
    Private nBlockSize As Integer = 100

    ''' <summary>
    ''' Runs the whole sync in one pass: check the schema, read everything from WMI, rebuild and
    ''' fill the tables, grant read access, then write the new search codes back to WMI. Every
    ''' exception lands in the single outer Catch, which prints it, so the process ends normally
    ''' even when a step fails.
    ''' </summary>
    Sub Main()

        ' Holds the OV_Service objects that received a freshly generated search code in the
        ' service loop. These are the same objects that were inserted into SQL, so the write-back
        ' at the end stores exactly the codes that went into the table.
        Dim alRefreshServices As New ArrayList
        Console.WriteLine("OVSDSync.exe:  Copyright 2005, Northwind Systems")

        Try
            ' VerifySDSearchCode returns True only when the property exists in the schema. Whether
            ' any instance has a value for it is not checked here.
            If VerifySDSearchCode() = True Then
                'Do nothing, value already assigned
            Else
                ' After the property is added to the class, the run stops without syncing. The
                ' console message tells the operator which services to restart before running
                ' again.
                If CreateSDSearchCode() = True Then
                    Console.WriteLine("Added Search Code Attribute to OV_Service.  You must stop the WMI Service (net stop winmgmt /y) and then restart the OVOW Processes with vpstat -3 -r start")
                    Exit Sub
                Else
                    Console.WriteLine("Could not add SDSearchCode property to OV_Service.  Verify that you are an administrator")
                    ' This exception is caught by the outer Catch at the end of Main, so it is
                    ' printed instead of ending the process with an error.
                    Throw New ArgumentException("Cannot modify object schema")
                End If
            End If

            ' All six WMI reads finish before any SQL work starts. A failing WMI query therefore
            ' reaches the outer Catch before any table is dropped.
            Dim aMngNode() As OV_ManagedNode = GetOVManagedNodeList()
            Console.WriteLine("Got " + aMngNode.Length.ToString + " nodes")


            Dim aMngNodeGroup() As OV_NodeGroup = GetOVNodeGroupList()
            Console.WriteLine("Got " + aMngNodeGroup.Length.ToString + " node groups")

            Dim aMngNodeGroupMembers() As OV_NodeGroupMember = GetOVNodeGroupMemberList()
            Console.WriteLine("Got " + aMngNodeGroupMembers.Length.ToString + " node group memberships")

            Dim aServices() As OV_Service = GetOVServiceList()
            Console.WriteLine("Got " + aServices.Length.ToString + " services")

            Dim aServComp() As OV_ServiceComposition = GetOVServiceCompositionList()
            Console.WriteLine("Got " + aServComp.Length.ToString + " compositions")

            Dim aServdep() As OV_ServiceDependency = GetOVServiceDependencyList()
            Console.WriteLine("Got " + aServdep.Length.ToString + " dependencies")


            Dim cn As New SqlConnection
            Dim strConn As String
            ' A missing key makes Get return Nothing. VB's = treats Nothing as equal to an empty
            ' string, so both a missing and an empty setting fall through to the default below.
            strConn = ConfigurationSettings.AppSettings.Get("OVSDSYNC.ConnectionString")
            If strConn = "" Then
                ' Default connection: Windows integrated security to the named instance OVOPS on
                ' the local machine, for example "data source=HOST1\OVOPS" when the computer is
                ' called HOST1.
                strConn = "integrated security='true';initial catalog=openview;data source=" + SystemInformation.ComputerName() + "\OVOPS"
            End If
            cn.ConnectionString = strConn
            cn.Open()
            Console.WriteLine("Connected to database")
            ' Switches to the fixed database named here whatever catalog the connection string
            ' gives, so every table below is created in this database.
            cn.ChangeDatabase("openview")
            Console.WriteLine("Connected to openview db..")

            ' One command object is reused for every statement. Each section resets CommandText
            ' and clears Parameters so values from the previous insert do not carry over.
            Dim cmd As SqlCommand = cn.CreateCommand()
            Dim nAffectedRecords As Integer

            'Build Node table
            Console.WriteLine("Building node table")
            ' The table is dropped and then recreated, so each run replaces its whole contents.
            ' Once the drop has run, the "if not exists" guard on the create is always true.
            cmd.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_NODE]') " + _
                    " and OBJECTPROPERTY(id, N'IsUserTable') = 1) drop table [dbo].[OV_SD_OW_NODE]"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_NODE]') " + _
                    "and OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN CREATE TABLE [dbo].[OV_SD_OW_NODE] (" + _
                    "[Path] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                    "[Caption] [nvarchar] (2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                    "[Description] [nvarchar] (2048) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," + _
                    "[SystemType] [nvarchar] (256) NOT NULL ," + _
                    "[OSType] [nvarchar] (256) NOT NULL ," + _
                    "[OSVersion] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL  ," + _
                    "[PrimaryNodeName] [nvarchar] (256) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL " + _
                    ") ON [PRIMARY]   End"
            cmd.ExecuteNonQuery()
            ' The primary key is added to an empty, just-created table. Two nodes with the same
            ' relative path make the second insert throw, which ends the run through the outer
            ' Catch.
            cmd.CommandText = "ALTER TABLE [dbo].[OV_SD_OW_NODE] WITH NOCHECK ADD CONSTRAINT [PK_OV_SD_OW_NODE] PRIMARY KEY  CLUSTERED " + _
            "(   [Path] )  ON [PRIMARY] "
            cmd.ExecuteNonQuery()

            For Each itm As OV_ManagedNode In aMngNode
                Try
                    ' An unset Description is Nothing, so .Length throws. The empty Catch swallows
                    ' that, the field stays Nothing, and AddSqlParameter later stores it as an
                    ' empty string.
                    If itm.Description.Length > 0 Then
                        ' Each single quote becomes a double-quote character. For example, O'Hara
                        ' is stored as O"Hara. Inserts are parameterized, so this changes the
                        ' stored text, not how the SQL is built.
                        itm.Description = itm.Description.Replace("'", """")
                    End If
                Catch
                End Try
                Try
                    If itm.Caption.Length > 0 Then
                        itm.Caption = itm.Caption.Replace("'", """")
                    End If
                Catch ex As Exception
                End Try
                ' Values are matched to columns by position, so the parameter order must follow
                ' the CREATE TABLE column order above.
                cmd.CommandText = "insert into ov_sd_ow_node  values(@Path,@Caption,@Description,@SystemType,@OSType,@OSVersion,@PrimaryNodeName)"
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, "@Path", itm.Path)
                AddSqlParameter(cmd, "@Caption", itm.Caption)
                AddSqlParameter(cmd, "@Description", itm.Description)
                AddSqlParameter(cmd, "@SystemType", itm.SysType)
                AddSqlParameter(cmd, "@OSType", itm.OSType)
                AddSqlParameter(cmd, "@OSVersion", itm.OSVer)
                AddSqlParameter(cmd, "@PrimaryNodeName", itm.PrimaryNodeName)
                nAffectedRecords = cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            'Build the node group table.  
            Console.WriteLine("Building node group table")
            cmd.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_NODEGROUP]') " + _
                "and OBJECTPROPERTY(id, N'IsUserTable') = 1) drop table [dbo].[OV_SD_OW_NODEGROUP] "

            cmd.ExecuteNonQuery()
            cmd.CommandText = "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_NODEGROUP]') " + _
                "and OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN CREATE TABLE [dbo].[OV_SD_OW_NODEGROUP] (" + _
                "	[Path] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                "	[Caption] [nvarchar] (2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                "	[Description] [nvarchar] (2048) COLLATE SQL_Latin1_General_CP1_CI_AS NULL " + _
                ") ON [PRIMARY] END"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER TABLE [dbo].[OV_SD_OW_NODEGROUP] WITH NOCHECK ADD CONSTRAINT [PK_OV_SD_OW_NODEGROUP] PRIMARY KEY  CLUSTERED " + _
            "([Path])  ON [PRIMARY] "
            cmd.ExecuteNonQuery()
            ' Node group captions and descriptions are inserted as read, without the quote
            ' replacement applied to nodes and services.
            For Each itm As OV_NodeGroup In aMngNodeGroup
                cmd.CommandText = "insert into ov_sd_ow_nodegroup  values(@Path,@Caption,@Description)"
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, "@Path", itm.Path)
                AddSqlParameter(cmd, "@Caption", itm.Caption)
                AddSqlParameter(cmd, "@Description", itm.Description)
                nAffectedRecords = cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            Console.WriteLine("Building node group member table")
            cmd.CommandText = "delete ov_sd_ow_nodegroupmember"
            cmd.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_NODEGROUPMEMBER]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) drop table [dbo].[OV_SD_OW_NODEGROUPMEMBER]"
            cmd.ExecuteNonQuery()
            ' This table gets no primary key, so duplicate GroupComponent/PartComponent pairs are
            ' accepted as separate rows.
            cmd.CommandText = "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_NODEGROUPMEMBER]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN " + _
                                        "CREATE TABLE [dbo].[OV_SD_OW_NODEGROUPMEMBER] (" + _
                                        "	[GroupComponent] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                                        "[PartComponent] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL " + _
                                        ") ON [PRIMARY] END"
            cmd.ExecuteNonQuery()

            For Each itm As OV_NodeGroupMember In aMngNodeGroupMembers
                cmd.CommandText = "insert into ov_sd_ow_nodegroupmember  values(@GroupComponent,@PartComponent)"
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, "@GroupComponent", itm.GroupComponent)
                AddSqlParameter(cmd, "@PartComponent", itm.PartComponent)
                nAffectedRecords = cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()


            'Build service table
            Console.WriteLine("Building service table")
            cmd.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_SERVICE]') " + _
                                "and OBJECTPROPERTY(id, N'IsUserTable') = 1) drop table [dbo].[OV_SD_OW_SERVICE]"
            nAffectedRecords = cmd.ExecuteNonQuery()

            cmd.CommandText = "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_SERVICE]') " + _
                    "and OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN CREATE TABLE [dbo].[OV_SD_OW_SERVICE] (" + _
                    "[Path] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                    "[Description] [nvarchar] (2048) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," + _
                    "[SearchCode] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                    "[Host] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NULL," + _
                    "[DisplayName] [nvarchar] (2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL " + _
                    ") ON [PRIMARY] END"

            nAffectedRecords = cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER TABLE [dbo].[OV_SD_OW_SERVICE] WITH NOCHECK ADD " + _
            "	CONSTRAINT [PK_OV_SD_OW_SERVICE] PRIMARY KEY  CLUSTERED " + _
                                "([Path])  ON [PRIMARY] "
            nAffectedRecords = cmd.ExecuteNonQuery()
            ' For each service, quotes are replaced in the description and caption, a search code
            ' is generated if needed, and the row is inserted. The insert runs even when the inner
            ' Try printed an error.
            For Each itm As OV_Service In aServices
                Try
                    If itm.ServiceDescription.Length > 0 Then
                        itm.ServiceDescription = itm.ServiceDescription.Replace("'", """")
                    End If
                Catch ex As Exception
                End Try
                Try
                    If itm.ServiceCaption.Length > 0 Then
                        itm.ServiceCaption = itm.ServiceCaption.Replace("'", """")
                    End If
                    Dim bGenerateGUID As Boolean = False
                    Try
                        ' Codes shorter than 20 characters are treated as absent and replaced. A
                        ' generated code is "OVSERVICE:" (10 characters) plus 32 hex digits, 42 in
                        ' all, so it passes this check on later runs and is kept.
                        If itm.SDSearchCode.Length < 20 Then
                            bGenerateGUID = True
                        End If
                    Catch ex1 As Exception
                        ' A Nothing code makes .Length throw a NullReferenceException. Landing
                        ' here is how an unset code is detected.
                        bGenerateGUID = True
                    End Try


                    If IsNothing(itm.SDSearchCode) = True Or bGenerateGUID = True Then
                        ' The "N" format gives 32 hex digits with no hyphens or braces.
                        Dim guidID As Guid = Guid.NewGuid
                        itm.SDSearchCode = "OVSERVICE:" + guidID.ToString("N")
                        'Save to OV_Service
                        alRefreshServices.Add(itm)
                    Else
                        'Property set do nothing
                    End If
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
                ' The SearchCode column is NOT NULL. By this point the field holds either an
                ' existing code of at least 20 characters or a new generated one.
                cmd.CommandText = "insert into ov_sd_ow_service  values(@Path,@Description,@SearchCode,@Host,@DisplayName)"
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, "@Path", itm.Path)
                AddSqlParameter(cmd, "@Description", itm.ServiceDescription)
                AddSqlParameter(cmd, "@SearchCode", itm.SDSearchCode)
                AddSqlParameter(cmd, "@Host", itm.HostPath)
                ' The caption was already quote-replaced above, so this second Replace has nothing
                ' left to change. ServiceCaption is never Nothing here because GetOVServiceList
                ' reads it with Convert.ToString.
                AddSqlParameter(cmd, "@DisplayName", itm.ServiceCaption.Replace("'", """"))
                nAffectedRecords = cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            Console.WriteLine("Building service component table")
            cmd.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_SERVICE_COMPOSITION]') " + _
                "and OBJECTPROPERTY(id, N'IsUserTable') = 1) drop table [dbo].[OV_SD_OW_SERVICE_COMPOSITION] "
            cmd.ExecuteNonQuery()

            cmd.CommandText = "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_SERVICE_COMPOSITION]') " + _
                    "and OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN CREATE TABLE [dbo].[OV_SD_OW_SERVICE_COMPOSITION] (" + _
                    "[GroupComponent] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                    "[PartComponent] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL " + _
                    ") ON [PRIMARY] END"
            cmd.ExecuteNonQuery()

            ' Each composition row stores the group and part as the object-path strings read from
            ' WMI, without checking that they match a Path in the service table.
            For Each itm As OV_ServiceComposition In aServComp
                cmd.CommandText = "insert into OV_SD_OW_SERVICE_COMPOSITION  values(@GroupComponent,@PartComponent)"
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, "@GroupComponent", itm.GroupComponent)
                AddSqlParameter(cmd, "@PartComponent", itm.PartComponent)
                nAffectedRecords = cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            Console.WriteLine("Building service dependency table")
            cmd.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_SERVICE_DEPENDENCY]') " + _
                    "and OBJECTPROPERTY(id, N'IsUserTable') = 1) drop table [dbo].[OV_SD_OW_SERVICE_DEPENDENCY]"
            nAffectedRecords = cmd.ExecuteNonQuery()

            cmd.CommandText = "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[OV_SD_OW_SERVICE_DEPENDENCY]') " + _
                    "and OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN CREATE TABLE [dbo].[OV_SD_OW_SERVICE_DEPENDENCY] (" + _
                    "[Antecedent] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," + _
                    "[Dependent] [nvarchar] (450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL " + _
                    ") ON [PRIMARY] END"

            nAffectedRecords = cmd.ExecuteNonQuery()

            For Each itm As OV_ServiceDependency In aServdep
                cmd.CommandText = "insert into OV_SD_OW_SERVICE_DEPENDENCY  values(@Antecedent,@Dependent)"
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, "@Antecedent", itm.Antecedent)
                AddSqlParameter(cmd, "@Dependent", itm.Dependent)
                nAffectedRecords = cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            'Grant SELECT permissions for the ov_sd_XX tables
            Console.WriteLine("Granting SELECT rights to role_ovdb_user for new tables")
            ' The grants run after all six tables have been recreated. Dropping a table discards
            ' its permissions, so without these lines the role would lose read access on every
            ' run. A failing GRANT goes to the outer Catch, and the WMI write-back below is then
            ' skipped.
            cmd.CommandText = "GRANT SELECT ON OV_SD_OW_SERVICE TO role_ovdb_user"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "GRANT SELECT ON OV_SD_OW_SERVICE_COMPOSITION TO role_ovdb_user"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "GRANT SELECT ON OV_SD_OW_SERVICE_DEPENDENCY TO role_ovdb_user"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "GRANT SELECT ON OV_SD_OW_NODE TO role_ovdb_user"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "GRANT SELECT ON OV_SD_OW_NODEGROUP TO role_ovdb_user"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "GRANT SELECT ON OV_SD_OW_NODEGROUPMEMBER TO role_ovdb_user"
            cmd.ExecuteNonQuery()

            ' The write-back to WMI happens only after all SQL work has succeeded. If it stops
            ' partway, the rest of the services keep no code in WMI and get a different new code
            ' on the next run.
            cn.Close()

            Dim svcScope As New System.Management.ManagementScope("root\hewlettpackard\openview\data")
            svcScope.Connect()
            For Each itm As OV_Service In alRefreshServices
                Console.WriteLine("New GUID assigned " + itm.SDSearchCode + " to " + itm.ServiceCaption)
                ' The instance is reopened from the Path saved during the read and fetched with
                ' Get. Put then writes back the whole current instance with only the two
                ' properties below changed.
                Dim objService As New ManagementObject(svcScope, New ManagementPath(itm.Path), New ObjectGetOptions)
                objService.Get()
                objService("SDSearchCode") = itm.SDSearchCode
                ' SystemName is cleared on the instance before Put writes it back.
                objService("SystemName") = Nothing
                objService.Put()
            Next


        Catch ex As Exception
            Console.WriteLine("Exception caught:  " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one named parameter to cmd. Nothing is turned into an empty string, so NOT NULL columns
    ''' accept unset WMI values and nullable Description columns receive "" rather than NULL. The
    ''' parameter type is inferred from the String value.
    ''' </summary>
    Private Sub AddSqlParameter(ByVal cmd As SqlCommand, ByVal strName As String, ByVal strValue As String)
        Dim objParam As SqlParameter = cmd.CreateParameter()
        objParam.ParameterName = strName
        If strValue Is Nothing Then
            objParam.Value = ""
        Else
            objParam.Value = strValue
        End If
        cmd.Parameters.Add(objParam)
    End Sub

    ''' <summary>
    ''' Reads every managed node and builds an OV_ManagedNode for each. Per node it also does one
    ''' extra instance fetch for the severity and two class loads through GetQualifierText, so the
    ''' cost grows with several WMI calls per node.
    ''' </summary>
    Function GetOVManagedNodeList() As OV_ManagedNode()
        Dim objMO As ManagementObject
        Dim alRetVal As ArrayList


        Dim objManagedElementSearcher As ManagementObjectSearcher = New ManagementObjectSearcher()
        Dim objMOC As ManagementObjectCollection
        Dim objMS As ManagementScope = New ManagementScope("root\hewlettpackard\openview\data")
        alRetVal = New ArrayList
        Dim strRootQuery As String = "select * from ov_managednode"
        objManagedElementSearcher.Query.QueryString = strRootQuery
        objManagedElementSearcher.Scope = objMS
        ' With ReturnImmediately on and Rewindable off, results stream in batches of nBlockSize.
        ' The collection can be walked only once, forward, which the single For Each below does.
        objManagedElementSearcher.Options.BlockSize = nBlockSize
        objManagedElementSearcher.Options.ReturnImmediately = True
        objManagedElementSearcher.Options.Rewindable = False
        objMOC = objManagedElementSearcher.Get

        For Each objMO In objMOC
            Dim objOVManagedNode As New OV_ManagedNode
            objOVManagedNode.Caption = CStr(objMO("Caption"))
            objOVManagedNode.Description = CStr(objMO("Description"))
            objOVManagedNode.ID = CStr(objMO("Name"))
            objOVManagedNode.AgtID = CStr(objMO("AgentID"))
            objOVManagedNode.CommPath = CStr(objMO("CommunicationPath"))
            objOVManagedNode.OSVer = CStr(objMO("OSVersion"))
            ' OSType and SystemType hold codes. GetQualifierText turns each code into its display
            ' text using the property's ValueMap and Values qualifiers.
            objOVManagedNode.OSType = GetQualifierText(objMO.Properties("OSType"))
            objOVManagedNode.SysType = GetQualifierText(objMO.Properties("SystemType"))
            ' The relative path identifies the instance. It becomes the SQL primary key and is
            ' used to locate the matching severity object.
            objOVManagedNode.Path = objMO.Path.RelativePath

            objOVManagedNode.PrimaryNodeName = CStr(objMO("PrimaryNodeName"))
            ' Builds the key path of the node's OV_ElementState. Double quotes inside the node
            ' path become single quotes so the path can sit inside the double-quoted key. For
            ' example, OV_ManagedNode.Name="n1" gives
            ' OV_ElementState.ElementPath="OV_ManagedNode.Name='n1'".
            Dim strSeverityPath As String = "OV_ElementState.ElementPath=""" + objMO.Path.RelativePath.Replace("""", "'") + """"

            Dim objElementState As ManagementObject = New ManagementObject(strSeverityPath)
            objElementState.Scope = objMS

            objElementState.Get()
            ' An unset Severity converts to 0, which is not a named OVSeverity member. CType does
            ' not check the range, so any integer is accepted.
            objOVManagedNode.State = CType(Convert.ToInt32(objElementState("Severity")), OVSeverity)

            alRetVal.Add(objOVManagedNode)
        Next

        Return CType(alRetVal.ToArray(GetType(OV_ManagedNode)), OV_ManagedNode())
    End Function

    ''' <summary>
    ''' Reads every OV_Service. SDSearchCode stays Nothing wherever the property is unset, and an
    ''' unset Caption becomes an empty string.
    ''' </summary>
    Function GetOVServiceList() As OV_Service()
        Dim objMO As ManagementObject
        Dim alRetVal As ArrayList


        Dim objManagedElementSearcher As ManagementObjectSearcher = New ManagementObjectSearcher()
        Dim objMOC As ManagementObjectCollection
        Dim objMS As ManagementScope = New ManagementScope("root\hewlettpackard\openview\data")


        alRetVal = New ArrayList
        Dim strRootQuery As String = "select * from ov_service"
        objManagedElementSearcher.Query.QueryString = strRootQuery
        objManagedElementSearcher.Scope = objMS
        objManagedElementSearcher.Options.BlockSize = nBlockSize
        objManagedElementSearcher.Options.ReturnImmediately = True
        objManagedElementSearcher.Options.Rewindable = False
        objMOC = objManagedElementSearcher.Get

        For Each objMO In objMOC
            Dim objOVService As New OV_Service
            objOVService.ServiceCaption = Convert.ToString(objMO("Caption"))
            objOVService.ServiceDescription = CStr(objMO("Description"))
            objOVService.ServiceID = CStr(objMO("Name"))
            objOVService.HostPath = CStr(objMO("HostPath"))
            objOVService.ServiceType = CStr(objMO("ServiceTypeID"))
            objOVService.Path = objMO.Path.RelativePath
            objOVService.SDSearchCode = CStr(objMO("SDSearchCode"))
            
            alRetVal.Add(objOVService)
        Next

        Return CType(alRetVal.ToArray(GetType(OV_Service)), OV_Service())
    End Function

    ''' <summary>
    ''' Reads every node group into OV_NodeGroup objects. An unset Caption or Description stays
    ''' Nothing here and becomes an empty string when inserted.
    ''' </summary>
    Function GetOVNodeGroupList() As OV_NodeGroup()
        Dim objMO As ManagementObject
        Dim alRetVal As ArrayList


        Dim objManagedElementSearcher As ManagementObjectSearcher = New ManagementObjectSearcher()
        Dim objMOC As ManagementObjectCollection
        Dim objMS As ManagementScope = New ManagementScope("root\hewlettpackard\openview\data")

        alRetVal = New ArrayList
        Dim strRootQuery As String = "select * from ov_nodegroup"
        objManagedElementSearcher.Query.QueryString = strRootQuery
        objManagedElementSearcher.Scope = objMS
        objManagedElementSearcher.Options.BlockSize = nBlockSize
        objManagedElementSearcher.Options.ReturnImmediately = True
        objManagedElementSearcher.Options.Rewindable = False
        objMOC = objManagedElementSearcher.Get

        For Each objMO In objMOC
            Dim objOVNodeGroup As New OV_NodeGroup
            objOVNodeGroup.Caption = CStr(objMO("Caption"))
            objOVNodeGroup.Description = CStr(objMO("Description"))
            objOVNodeGroup.ID = CStr(objMO("Name"))
            objOVNodeGroup.Path = objMO.Path.RelativePath

            alRetVal.Add(objOVNodeGroup)
        Next

        Return CType(alRetVal.ToArray(GetType(OV_NodeGroup)), OV_NodeGroup())

    End Function

    ''' <summary>
    ''' Reads every group membership association. GroupComponent and PartComponent are reference
    ''' properties, so each comes back as an object-path string.
    ''' </summary>
    Function GetOVNodeGroupMemberList() As OV_NodeGroupMember()
        Dim objMO As ManagementObject
        Dim alRetVal As ArrayList


        Dim objManagedElementSearcher As ManagementObjectSearcher = New ManagementObjectSearcher()
        Dim objMOC As ManagementObjectCollection
        Dim objMS As ManagementScope = New ManagementScope("root\hewlettpackard\openview\data")


        alRetVal = New ArrayList
        Dim strRootQuery As String = "select * from ov_nodegroupmember"
        objManagedElementSearcher.Query.QueryString = strRootQuery
        objManagedElementSearcher.Scope = objMS
        objManagedElementSearcher.Options.BlockSize = nBlockSize
        objManagedElementSearcher.Options.ReturnImmediately = True
        objManagedElementSearcher.Options.Rewindable = False
        objMOC = objManagedElementSearcher.Get

        For Each objMO In objMOC
            Dim objOVNodeGroupMember As New OV_NodeGroupMember
            objOVNodeGroupMember.GroupComponent = CStr(objMO("GroupComponent"))
            objOVNodeGroupMember.PartComponent = CStr(objMO("PartComponent"))

            alRetVal.Add(objOVNodeGroupMember)
        Next

        Return CType(alRetVal.ToArray(GetType(OV_NodeGroupMember)), OV_NodeGroupMember())
    End Function

    ''' <summary>
    ''' Reads every service dependency association. Antecedent and Dependent are object-path strings
    ''' naming the two services involved.
    ''' </summary>
    Function GetOVServiceDependencyList() As OV_ServiceDependency()
        Dim objMO As ManagementObject
        Dim alRetVal As ArrayList

        Dim objManagedElementSearcher As ManagementObjectSearcher = New ManagementObjectSearcher()
        Dim objMOC As ManagementObjectCollection
        Dim objMS As ManagementScope = New ManagementScope("root\hewlettpackard\openview\data")


        alRetVal = New ArrayList
        Dim strRootQuery As String = "select * from ov_servicedependency"
        objManagedElementSearcher.Query.QueryString = strRootQuery
        objManagedElementSearcher.Scope = objMS
        objManagedElementSearcher.Options.BlockSize = nBlockSize
        objManagedElementSearcher.Options.ReturnImmediately = True
        objManagedElementSearcher.Options.Rewindable = False
        objMOC = objManagedElementSearcher.Get

        For Each objMO In objMOC
            Dim objOVServiceDependency As New OV_ServiceDependency
            objOVServiceDependency.Antecedent = CStr(objMO("Antecedent"))
            objOVServiceDependency.Dependent = CStr(objMO("Dependent"))

            alRetVal.Add(objOVServiceDependency)
        Next

        Return CType(alRetVal.ToArray(GetType(OV_ServiceDependency)), OV_ServiceDependency())
    End Function

    ''' <summary>
    ''' Reads every service composition association. The group and part are kept as object-path
    ''' strings, in the same shape as the node group memberships.
    ''' </summary>
    Function GetOVServiceCompositionList() As OV_ServiceComposition()
        Dim objMO As ManagementObject
        Dim alRetVal As ArrayList

        Dim objManagedElementSearcher As ManagementObjectSearcher = New ManagementObjectSearcher()
        Dim objMOC As ManagementObjectCollection
        Dim objMS As ManagementScope = New ManagementScope("root\hewlettpackard\openview\data")


        alRetVal = New ArrayList
        Dim strRootQuery As String = "select * from ov_servicecomposition"
        objManagedElementSearcher.Query.QueryString = strRootQuery
        objManagedElementSearcher.Scope = objMS
        objManagedElementSearcher.Options.BlockSize = nBlockSize
        objManagedElementSearcher.Options.ReturnImmediately = True
        objManagedElementSearcher.Options.Rewindable = False
        objMOC = objManagedElementSearcher.Get

        For Each objMO In objMOC
            Dim objOVServiceComp As New OV_ServiceComposition
            objOVServiceComp.GroupComponent = CStr(objMO("GroupComponent"))
            objOVServiceComp.PartComponent = CStr(objMO("PartComponent"))

            alRetVal.Add(objOVServiceComp)
        Next

        Return CType(alRetVal.ToArray(GetType(OV_ServiceComposition)), OV_ServiceComposition())
    End Function

    ''' <summary>
    ''' Converts a coded property value into its display text. It loads the definition of the class
    ''' that declares the property (its Origin), with amended qualifiers so the localized Values are
    ''' present. It then pairs ValueMap(i) with Values(i) and looks up the property's value as a
    ''' string.
    ''' </summary>
    Function GetQualifierText(ByVal objProperty As PropertyData) As String

        Dim objOptions As Management.ObjectGetOptions = New ObjectGetOptions()
        objOptions.UseAmendedQualifiers = True

        Dim objManagementClass As ManagementClass = New ManagementClass("root\hewlettpackard\openview\data", objProperty.Origin, objOptions)
        objManagementClass.Get()

        Dim propDef As PropertyData = objManagementClass.Properties(objProperty.Name)
        Dim qdCol As QualifierDataCollection = propDef.Qualifiers
        Dim intCount As Integer = 0

        Dim keyValue As Hashtable = New Hashtable
        Dim qdValueMap As QualifierData = qdCol("ValueMap")
        Dim qdValues As QualifierData = qdCol("Values")

        Dim key As Object
        ' Both qualifiers must be string arrays, and Values must have at least as many entries as
        ' ValueMap. Otherwise aValues(intCount) goes out of range. A repeated ValueMap entry makes
        ' Hashtable.Add throw.
        Dim aValueMap As String() = CType(qdValueMap.Value, String())
        Dim aValues As String() = CType(qdValues.Value, String())
        For Each key In aValueMap
            keyValue.Add(key, aValues(intCount))
            intCount += 1
        Next

        ' Example: ValueMap {"1","2"} with Values {"A","B"} and a property value of 2 looks up "2"
        ' and returns "B". A value missing from ValueMap finds nothing, so Nothing is returned and
        ' later stored as an empty string.
        Return CStr(keyValue(Convert.ToString(objProperty.Value)))


    End Function

    ''' <summary>
    ''' Severity levels as single-bit values. Only Main's node reader uses this type, casting the
    ''' raw WMI number straight into it.
    ''' </summary>
    Public Enum OVSeverity
        ''' <summary>
        ''' No Severity established
        ''' </summary>
        ''' <remarks></remarks>
        Unknown = 1
        ''' <summary>
        ''' Object is normal or OK
        ''' </summary>
        ''' <remarks></remarks>
        Normal = 2
        ''' <summary>
        ''' In a warning state
        ''' </summary>
        ''' <remarks></remarks>
        Warning = 4
        ''' <summary>
        ''' The object is in a minor state
        ''' </summary>
        ''' <remarks></remarks>
        Minor = 8
        ''' <summary>
        ''' The object is in a major state
        ''' </summary>
        ''' <remarks></remarks>
        Major = 16
        ''' <summary>
        ''' The object is down
        ''' </summary>
        ''' <remarks></remarks>
        Critical = 32
    End Enum

    ''' <summary>
    ''' Holds one service as read from WMI. Main edits the caption, description and SDSearchCode in
    ''' place, and the same object is reused for the SQL insert and the WMI write-back.
    ''' </summary>
    Class OV_Service
        Public ServiceID As String
        Public ServiceCaption As String
        Public ServiceDescription As String
        Public ParentID As String
        Public State As OVSeverity
        Public ServiceType As String
        Public Attributes() As String
        ''' <summary>
        ''' Read from the service's HostPath property and stored in the nullable Host column;
        ''' Nothing is still sent as an empty string.
        ''' </summary>
        Public HostPath As String
        Public Path As String
        ''' <summary>
        ''' Nothing when the WMI property is unset. Main replaces any code shorter than 20
        ''' characters with a generated one.
        ''' </summary>
        Public SDSearchCode As String
    End Class

    Class OV_ServiceDependency
        Public Antecedent As String
        Public Dependent As String
    End Class

    Class OV_ServiceComposition
        Public GroupComponent As String
        Public PartComponent As String
    End Class

    Class OV_NodeGroupMember
        Public GroupComponent As String
        Public PartComponent As String
    End Class

    Class OV_NodeGroup
        Public ID As String
        Public Caption As String
        Public Description As String
        Public Path As String
    End Class

    ''' <summary>
    ''' Holds one managed node. OSType and SysType hold display text from GetQualifierText rather
    ''' than raw codes, and Path is the WMI relative path used as the table key.
    ''' </summary>
    Class OV_ManagedNode
        Public ID As String
        Public Caption As String
        Public Description As String
        Public AgtID As String
        Public CommPath As String
        Public OSVer As String
        Public OSType As String
        Public SysType As String
        Public State As OVSeverity
        Public ParentGroup As String
        Public PrimaryNodeName As String
        Public Path As String
    End Class

    ''' <summary>
    ''' Adds SDSearchCode as a single-valued string property (the False means not an array) to the
    ''' OV_Service class definition, and saves the schema with Put. Any failure, such as missing
    ''' rights, returns False instead of throwing.
    ''' </summary>
    Function CreateSDSearchCode() As Boolean
        Try
            Dim objOVService As ManagementClass

            objOVService = New ManagementClass("root\hewlettpackard\openview\data", "OV_Service", New ObjectGetOptions)
            objOVService.Get()
            Dim propDataCol As PropertyDataCollection = objOVService.Properties
            propDataCol.Add("SDSearchCode", CimType.String, False)
            objOVService.Put()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether SDSearchCode exists by loading the one instance whose Name is root_services
    ''' and scanning its property names without regard to case. If that instance cannot be loaded,
    ''' the result is False, and Main then tries to add the property.
    ''' </summary>
    Function VerifySDSearchCode() As Boolean
        Try
            Dim objOVService As ManagementObject

            objOVService = New ManagementObject("root\hewlettpackard\openview\data", "OV_Service.Name='root_services'", New ObjectGetOptions)
            objOVService.Get()
            Dim propDataCol As PropertyDataCollection = objOVService.Properties
            Dim bCodeSet As Boolean = False
            For Each pData As PropertyData In propDataCol
                If pData.Name.ToLower = "sdsearchcode" Then
                    bCodeSet = True
                End If

            Next
            Return bCodeSet


        Catch ex As Exception
            Return False
        End Try
    End Function



End Module
