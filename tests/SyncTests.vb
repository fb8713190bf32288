' Jobs 2 to 9: a run against the SQL Server stand-in rebuilds the openview tables and writes new
' search codes back to WMI.
Public Class SyncTests
    ''' <summary>
    ''' The order here matches the row counts checked below.
    ''' </summary>
    Private Shared ReadOnly Tables As String() = {"OV_SD_OW_NODE", "OV_SD_OW_NODEGROUP", "OV_SD_OW_NODEGROUPMEMBER", "OV_SD_OW_SERVICE", "OV_SD_OW_SERVICE_COMPOSITION", "OV_SD_OW_SERVICE_DEPENDENCY"}

    ' The program on the sample repository, which already declares SDSearchCode here.
    Private Shared Function SyncingProgram(nPort As Integer) As Program
        Dim program As New Program()
        program.UsePort(nPort)
        ' Without this declaration the run would add SDSearchCode and stop, as the schema tests
        ' show, and it would never reach the database.
        program.EditRepository(Sub(r) Program.ClassOf(r, "OV_Service").Add(<property name="SDSearchCode"/>))
        Return program
    End Function

    Private Shared Function Service(repository As XDocument, strName As String) As XElement
        ' A service is identified by the value of its first property element, and Single fails the
        ' test at once if no instance, or more than one, matches.
        Return repository.Root.<instance>.Single(Function(i) i.@class = "OV_Service" AndAlso i.<property>.First().Value = strName)
    End Function

    Private Shared Function SearchCodeOf(repository As XDocument, strName As String) As String
        ' This gives Nothing when the instance has no SDSearchCode property at all.
        Return Service(repository, strName).<property>.SingleOrDefault(Function(p) p.@name = "SDSearchCode")?.Value
    End Function

    <Fact>
    Public Sub RunRebuildsEveryTableAndGrantsSelect()
        Using server As New SqlServerStandIn()
            Dim strOutput As String = SyncingProgram(server.Port).Run()
            For Each strLine As String In {"Got 2 nodes", "Got 2 node groups", "Got 2 node group memberships", "Got 3 services", "Got 2 compositions", "Got 1 dependencies", "Connected to database", "Connected to openview db.."}
                Assert.Contains(strLine, strOutput)
            Next
            Dim data As DataSet = server.Database
            Assert.Equal({2, 2, 2, 3, 2, 1}, Tables.Select(Function(t) data.Tables(t).Rows.Count))
            ' An exact match means each table received one grant and nothing more.
            Assert.All(Tables, Sub(t) Assert.Equal("SELECT TO role_ovdb_user", data.Tables(t).ExtendedProperties("Grants")))
            Dim nodes As DataTable = data.Tables("OV_SD_OW_NODE")
            Assert.Equal("Path", nodes.PrimaryKey.Single().ColumnName)
            ' Path is the primary key, so Find takes the full path text, for example
            ' OV_ManagedNode.Name="web01".
            Dim web As DataRow = nodes.Rows.Find("OV_ManagedNode.Name=""web01""")
            ' The caption holds a double quote, which must come through the parameters unchanged.
            Assert.Equal("Sales"" web server", web("Caption"))
            Assert.Equal("Windows", web("OSType"))
            Assert.Equal("x86/x64 Compatible", web("SystemType"))
            ' A node without a description gets an empty string, not DBNull.
            Assert.Equal("", nodes.Rows.Find("OV_ManagedNode.Name=""db01""")("Description"))
        End Using
    End Sub

    <Fact>
    Public Sub ShortOrMissingSearchCodesAreReplacedWrittenBackAndKept()
        ' This code has 20 characters and is kept, while the 19-character code given to orders
        ' below counts as short and is replaced.
        Const strKept As String = "SD-0000-0000-0000-01"
        Dim program As Program
        Dim data As DataSet
        Using server As New SqlServerStandIn()
            program = SyncingProgram(server.Port)
            program.EditRepository(
                Sub(r)
                    Service(r, "shop").Add(<property name="SDSearchCode"><%= strKept %></property>)
                    Service(r, "orders").Add(<property name="SDSearchCode">SD-0000-0000-0000-0</property>)
                    ' A service without a Caption still gets its row and a new code.
                    Service(r, "orders").<property>.Single(Function(p) p.@name = "Caption").Remove()
                End Sub)
            Dim strOutput As String = program.Run()
            data = server.Database
            Dim services As DataTable = data.Tables("OV_SD_OW_SERVICE")
            Assert.Equal(strKept, services.Rows.Find("OV_Service.Name=""shop""")("SearchCode"))
            Assert.Equal(strKept, SearchCodeOf(program.Repository, "shop"))
            For Each strName As String In {"orders", "root_services"}
                Dim strCode As String = CStr(services.Rows.Find("OV_Service.Name=""" & strName & """")("SearchCode"))
                ' A new code is OVSERVICE: followed by 32 lower-case hex digits.
                Assert.Matches("^OVSERVICE:[0-9a-f]{32}$", strCode)
                Assert.Equal(strCode, SearchCodeOf(program.Repository, strName))
                Assert.Contains("New GUID assigned " & strCode & " to ", strOutput)
            Next
            ' A missing Caption becomes an empty DisplayName rather than DBNull.
            Assert.Equal("", services.Rows.Find("OV_Service.Name=""orders""")("DisplayName"))
            ' The write-back clears SystemName.
            Assert.DoesNotContain(Service(program.Repository, "orders").<property>, Function(p) p.@name = "SystemName")
        End Using

        ' A row added between the runs is gone after the next one, which keeps every code.
        data.Tables("OV_SD_OW_NODEGROUP").Rows.Add("OV_NodeGroup.Name=""old""", "Old", "")
        ' The second server starts from a copy of the first run's database plus the added row, on
        ' a new port, so the config must be pointed at it again.
        Using server As New SqlServerStandIn(data)
            program.UsePort(server.Port)
            Dim strOutput As String = program.Run()
            Assert.Contains("Granting SELECT rights", strOutput)
            ' Every code is valid after the first run, so none is replaced.
            Assert.DoesNotContain("New GUID assigned", strOutput)
            Dim rebuilt As DataSet = server.Database
            ' There are two rows, not the three that were present before this run, so the table
            ' was rebuilt from WMI.
            Assert.Equal(2, rebuilt.Tables("OV_SD_OW_NODEGROUP").Rows.Count)
            ' The codes are compared as sequences in row order, so the rebuild must keep both the
            ' codes and their order.
            Assert.Equal(data.Tables("OV_SD_OW_SERVICE").Select().Select(Function(r) r("SearchCode")), rebuilt.Tables("OV_SD_OW_SERVICE").Select().Select(Function(r) r("SearchCode")))
        End Using
    End Sub

    <Fact>
    Public Sub NoServerListeningEndsRunWithoutWritingCodesBack()
        ' Nothing listens on a port that FreePort has just released, so connecting fails.
        Dim program As Program = SyncingProgram(SqlServerStandIn.FreePort())
        Assert.Contains("Exception caught:", program.Run())
        ' root_services had no code before the run, and it still has none because nothing was
        ' written back.
        Assert.Null(SearchCodeOf(program.Repository, "root_services"))
    End Sub

    <Fact>
    Public Sub NodeWithoutElementStateEndsRunBeforeDatabase()
        Using server As New SqlServerStandIn()
            Dim program As Program = SyncingProgram(server.Port)
            program.EditRepository(Sub(r) r.Root.<instance>.First(Function(i) i.@class = "OV_ElementState").Remove())
            Dim strOutput As String = program.Run()
            Assert.Contains("Exception caught:", strOutput)
            Assert.DoesNotContain("Connected to database", strOutput)
            ' The server writes openview.xml only after a statement that changes data and none was
            ' given at start, so the missing file shows that no statement reached it.
            Assert.False(File.Exists(server.DatabaseFile))
        End Using
    End Sub
End Class
