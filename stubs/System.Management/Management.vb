' Stand-in for WMI and its System.Management classes, which Mono does not implement. Only the
' members that OVSDSync calls are here. A namespace such as root\hewlettpackard\openview\data is
' one XML file under the program's base directory (root/hewlettpackard/openview/data.xml) that
' holds class definitions (<class name key>, with <property name> and <qualifier name><value>)
' and instances (<instance class>, with <property name>text</property>).

Public Enum CimType
    ''' <summary>
    ''' Only String is defined here, whereas the real CimType has a member for each CIM type, with
    ''' String also 8.
    ''' </summary>
    [String] = 8
End Enum

Public Class ObjectGetOptions
    Public Property UseAmendedQualifiers As Boolean
End Class

Public Class EnumerationOptions
    ''' <summary>
    ''' These options are stored, but nothing in this stub reads them, so block size, rewinding and
    ''' immediate return have no effect, unlike in System.Management.
    ''' </summary>
    Public Property BlockSize As Integer
    Public Property ReturnImmediately As Boolean
    Public Property Rewindable As Boolean
End Class

Public Class ObjectQuery
    Public Property QueryString As String
End Class

Public Class ManagementPath
    Public Property RelativePath As String

    Public Sub New(path As String)
        RelativePath = path
    End Sub
End Class

Public Class ManagementScope
    Friend ReadOnly FileName As String

    Public Sub New(path As String)
        FileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.Replace("\", "/") & ".xml")
    End Sub

    Public Sub Connect()
        ' A missing namespace throws FileNotFoundException here, where System.Management throws
        ' ManagementException with the InvalidNamespace error code.
        If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException("Invalid namespace", FileName)
    End Sub

    Friend Function Load() As XDocument
        Connect()
        Return XDocument.Load(FileName)
    End Function

    ' Classes, properties and qualifiers are found by name, case-insensitively as in WMI.
    Friend Shared Function Named(elements As IEnumerable(Of XElement), name As String) As XElement
        Return elements.FirstOrDefault(Function(e) String.Equals(e.@name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' The definition of the named class; an unknown class throws.
    Friend Shared Function ClassOf(document As XDocument, className As String) As XElement
        Dim definition As XElement = Named(document.Root.<class>, className)
        If definition Is Nothing Then Throw New KeyNotFoundException("Invalid class " & className)
        Return definition
    End Function

    Friend Shared Function InstancesOf(document As XDocument, definition As XElement) As IEnumerable(Of XElement)
        Return document.Root.<instance>.Where(Function(i) String.Equals(i.@class, definition.@name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class ManagementObject
    Friend Document As XDocument
    Friend Definition As XElement
    Friend Instance As XElement

    Public Property Scope As ManagementScope
    Public Property Path As ManagementPath

    Public Sub New(path As String)
        Me.Path = New ManagementPath(path)
    End Sub

    Public Sub New(scopeString As String, pathString As String, options As ObjectGetOptions)
        Me.New(New ManagementScope(scopeString), New ManagementPath(pathString), options)
    End Sub

    Public Sub New(scope As ManagementScope, path As ManagementPath, options As ObjectGetOptions)
        Me.Scope = scope
        Me.Path = path
    End Sub

    ' An instance read by a query, whose relative path is Class.Key="value".
    Friend Sub New(scope As ManagementScope, document As XDocument, definition As XElement, instance As XElement)
        Me.Scope = scope
        Me.Document = document
        Me.Definition = definition
        Me.Instance = instance
        Dim strPath As String = definition.@name
        If definition.@key IsNot Nothing Then strPath &= "." & definition.@key & "=""" & Properties(definition.@key).Value & """"
        Path = New ManagementPath(strPath)
    End Sub

    Default Public Property Item(propertyName As String) As Object
        Get
            Return Properties(propertyName).Value
        End Get
        Set(value As Object)
            Properties(propertyName).Value = value
        End Set
    End Property

    Public ReadOnly Property Properties As PropertyDataCollection
        Get
            Return New PropertyDataCollection(Me)
        End Get
    End Property

    ' Resolves Class.Key="value" or Class.Key='value' to the instance that holds that key.
    Public Overridable Sub [Get]()
        Dim m As Match = Regex.Match(Path.RelativePath, "^(\w+)\.(\w+)=([""'])(.*)\3$")
        If Not m.Success Then Throw New ArgumentException("Invalid object path " & Path.RelativePath)
        Load(m.Groups(1).Value)
        Instance = ManagementScope.InstancesOf(Document, Definition).FirstOrDefault(
            Function(i) ManagementScope.Named(i.<property>, m.Groups(2).Value)?.Value = m.Groups(4).Value)
        If Instance Is Nothing Then Throw New KeyNotFoundException("Not found " & Path.RelativePath)
    End Sub

    Protected Sub Load(className As String)
        Document = Scope.Load()
        Definition = ManagementScope.ClassOf(Document, className)
    End Sub

    ' Stores the whole namespace: this instance's values, or this class's definition.
    Public Sub Put()
        Document.Save(Scope.FileName)
    End Sub
End Class

Public Class ManagementClass
    Inherits ManagementObject

    Public Sub New(scope As String, path As String, options As ObjectGetOptions)
        MyBase.New(scope, path, options)
    End Sub

    Public Overrides Sub [Get]()
        Load(Path.RelativePath)
    End Sub
End Class

Public Class ManagementObjectCollection
    Inherits Collections.ObjectModel.Collection(Of ManagementObject)
End Class

Public Class ManagementObjectSearcher
    Public Property Query As New ObjectQuery
    Public Property Scope As ManagementScope
    Public Property Options As New EnumerationOptions

    ' Runs "select * from <class>", giving every instance of that class.
    Public Function [Get]() As ManagementObjectCollection
        ' Only select * with a bare class name is accepted, whereas real WQL also allows property
        ' lists and where clauses.
        Dim m As Match = Regex.Match(Query.QueryString, "^\s*select\s+\*\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New ArgumentException("Invalid query " & Query.QueryString)
        Dim doc As XDocument = Scope.Load()
        Dim definition As XElement = ManagementScope.ClassOf(doc, m.Groups(1).Value)
        Dim result As New ManagementObjectCollection
        For Each instance As XElement In ManagementScope.InstancesOf(doc, definition)
            result.Add(New ManagementObject(Scope, doc, definition, instance))
        Next
        Return result
    End Function
End Class

Public Class PropertyDataCollection
    Implements IEnumerable

    Private ReadOnly Owner As ManagementObject

    Friend Sub New(owner As ManagementObject)
        Me.Owner = owner
    End Sub

    ' A property that the class does not declare throws.
    Default Public ReadOnly Property Item(propertyName As String) As PropertyData
        Get
            Dim definition As XElement = ManagementScope.Named(Owner.Definition.<property>, propertyName)
            ' An undeclared property throws KeyNotFoundException here, where System.Management
            ' throws ManagementException with the NotFound code.
            If definition Is Nothing Then Throw New KeyNotFoundException("Not found " & propertyName)
            Return New PropertyData(Owner, definition)
        End Get
    End Property

    Public Sub Add(propertyName As String, propertyType As CimType, isArray As Boolean)
        Owner.Definition.Add(<property name=<%= propertyName %> type=<%= propertyType.ToString() & If(isArray, "[]", "") %>/>)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Owner.Definition.<property>.Select(Function(d) New PropertyData(Owner, d)).GetEnumerator()
    End Function
End Class

Public Class PropertyData
    Private ReadOnly Owner As ManagementObject
    Private ReadOnly Definition As XElement

    Friend Sub New(owner As ManagementObject, definition As XElement)
        Me.Owner = owner
        Me.Definition = definition
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Definition.@name
        End Get
    End Property

    ' The class that declares the property.
    Public ReadOnly Property Origin As String
        Get
            Return Owner.Definition.@name
        End Get
    End Property

    Public ReadOnly Property Qualifiers As QualifierDataCollection
        Get
            Return New QualifierDataCollection(Definition)
        End Get
    End Property

    ' The instance's text, or Nothing where it holds no value (and on a class).
    Public Property Value As Object
        Get
            Return If(Owner.Instance Is Nothing, Nothing, ManagementScope.Named(Owner.Instance.<property>, Name)?.Value)
        End Get
        Set(value As Object)
            Dim e As XElement = ManagementScope.Named(Owner.Instance.<property>, Name)
            If e IsNot Nothing Then e.Remove()
            If value IsNot Nothing Then Owner.Instance.Add(<property name=<%= Name %>><%= Convert.ToString(value) %></property>)
        End Set
    End Property
End Class

Public Class QualifierDataCollection
    Private ReadOnly Definition As XElement

    Friend Sub New(definition As XElement)
        Me.Definition = definition
    End Sub

    Default Public ReadOnly Property Item(qualifierName As String) As QualifierData
        Get
            Dim e As XElement = ManagementScope.Named(Definition.<qualifier>, qualifierName)
            If e Is Nothing Then Throw New KeyNotFoundException("Not found " & qualifierName)
            Return New QualifierData(e.<value>.Select(Function(v) v.Value).ToArray())
        End Get
    End Property
End Class

Public Class QualifierData
    Public ReadOnly Property Value As Object

    Friend Sub New(value As String())
        Me.Value = value
    End Sub
End Class
