' Starts the built SQL Server stand-in under mono, from a folder of its own, on a free port.
Public Class SqlServerStandIn
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sqlserver-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Binding port 0 lets the operating system choose a free port, and stopping the listener
    ''' releases it for the server process.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly Server As Process

    ' Starts on a copy of database, where one is given, as openview.xml.
    Public Sub New(Optional database As DataSet = Nothing)
        Program.CopyFolder(Path.Combine(Program.Checkout, "stubs", "SqlServer", "bin", Program.Configuration, "net48"), Folder)
        ' The file is named openview.xml, the file the server opens for database openview, and the
        ' schema is written with it so that columns and keys come back on reading.
        If database IsNot Nothing Then database.WriteXml(DatabaseFile, XmlWriteMode.WriteSchema)
        Dim info As New ProcessStartInfo("mono", "SqlServer.exe " & Port) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Server = Process.Start(info)
        ' Waiting for the first output line, which the server prints only once it is listening,
        ' means connections made after the constructor returns find it ready.
        Server.StandardOutput.ReadLine() ' listening
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Public ReadOnly Property DatabaseFile As String
        Get
            Return Path.Combine(Folder, "openview.xml")
        End Get
    End Property

    Public ReadOnly Property Database As DataSet
        Get
            Dim data As New DataSet()
            data.ReadXml(DatabaseFile)
            Return data
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server accepts connections in an endless loop and never exits by itself, so it must
        ' be killed.
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class
