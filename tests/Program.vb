' Runs the built OVSDSync.exe under mono, as its users do, from a folder of its own that holds a
' copy of the program and of the sample WMI repository.
Public Class Program
    ''' <summary>
    ''' The tests run from a folder four levels below the checkout root, for example
    ''' &lt;root&gt;/tests/bin/Debug/net48, and the four ".." steps lead back up to &lt;root&gt;.
    ''' </summary>
    Public Shared ReadOnly Checkout As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' This is the name of the folder above the output folder, such as Debug, and it is used to
    ''' find the matching build of the program and of the server.
    ''' </summary>
    Public Shared ReadOnly Configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
    ''' <summary>
    ''' A new GUID per instance gives each test its own copy, so runs never share a repository or
    ''' config file.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ovsdsync-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        CopyFolder(Path.Combine(Checkout, "src", "bin", Configuration, "net48"), Folder)
        ' The overwrite flag lets the sample repository replace any data.xml that the copied build
        ' output already holds.
        File.Copy(Path.Combine(Checkout, "stubs", "System.Management", "root", "hewlettpackard", "openview", "data.xml"), RepositoryFile, True)
    End Sub

    Public Shared Sub CopyFolder(strFrom As String, strTo As String)
        For Each strFile As String In Directory.GetFiles(strFrom, "*", SearchOption.AllDirectories)
            ' The relative part is cut off by prefix length, so "/a/net48/x/y.dll" from "/a/net48"
            ' lands at strTo & "/x/y.dll", and File.Copy throws if that file already exists.
            Dim strCopy As String = strTo & strFile.Substring(strFrom.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(strCopy))
            File.Copy(strFile, strCopy)
        Next
    End Sub

    Public ReadOnly Property RepositoryFile As String
        Get
            Return Path.Combine(Folder, "root", "hewlettpackard", "openview", "data.xml")
        End Get
    End Property

    Public ReadOnly Property Repository As XDocument
        Get
            Return XDocument.Load(RepositoryFile)
        End Get
    End Property

    Public Sub EditRepository(edit As Action(Of XDocument))
        Dim repository As XDocument = Me.Repository
        edit(repository)
        repository.Save(RepositoryFile)
    End Sub

    ' Points OVSDSync.exe.config's connection string at the SQL Server stand-in's port.
    Public Sub UsePort(nPort As Integer)
        Dim strConfig As String = Path.Combine(Folder, "OVSDSync.exe.config")
        ' This replaces everything up to the next semicolon, so "data
        ' source=localhost\SQLEXPRESS;" becomes "data source=localhost,54321;" for port 54321; the
        ' match is case-sensitive.
        File.WriteAllText(strConfig, Text.RegularExpressions.Regex.Replace(File.ReadAllText(strConfig), "data source=localhost[^;]*", "data source=localhost," & nPort))
    End Sub

    ' The named class of the repository, or Nothing.
    Public Shared Function ClassOf(repository As XDocument, className As String) As XElement
        ' The comparison here is case-sensitive, unlike the stub's own lookup by name.
        Return repository.Root.<class>.FirstOrDefault(Function(c) c.@name = className)
    End Function

    Public Function Run() As String
        Dim info As New ProcessStartInfo("mono", "OVSDSync.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            ' Reading all output before WaitForExit keeps the child from blocking on a full output
            ' pipe.
            Dim strOutput As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return strOutput
        End Using
    End Function
End Class
