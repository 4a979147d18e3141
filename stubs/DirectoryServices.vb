' Stand-in for the framework's System.DirectoryServices as used against IIS's ADSI provider (the IIS metabase,
' paths IIS://localhost/W3SVC/...). IIS can't run here and Mono's System.DirectoryServices speaks only LDAP, so this
' keeps the metabase's entries (path, schema class, properties) in the plain XML file iis_metabase.xml in the data
' folder (C:\NinjaAutoprovAppData\, as the other data files). A missing file starts as a fresh IIS: the AppPools
' container and the default site's root virtual directory. Only the members HelpersAutoprov.Installer calls.
' As in ADSI, property writes stay in the entry's cache until CommitChanges; Invoke (AppCreate3) writes at once.
Imports System.Runtime.InteropServices

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Private ReadOnly _path As String
        Private _schemaClassName As String
        Private _isNew As Boolean
        Private _properties As PropertyCollection

        Public Sub New(ByVal path As String)
            _path = path
        End Sub

        Friend Sub New(ByVal path As String, ByVal schemaClassName As String)
            _path = path
            _schemaClassName = schemaClassName
            _isNew = True
            _properties = New PropertyCollection(Nothing)
        End Sub

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return MetabaseFile.Find(MetabaseFile.Load(), path) IsNot Nothing
        End Function

        Friend ReadOnly Property MetabasePath As String
            Get
                Return _path
            End Get
        End Property

        ''' <summary>
        ''' Unlike the framework's DirectoryEntries, the collection returned here only offers Add:
        ''' it cannot be enumerated and has no Find or Remove.
        ''' </summary>
        Public ReadOnly Property Children As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        Public ReadOnly Property SchemaClassName As String
            Get
                If _schemaClassName Is Nothing Then _schemaClassName = Bind().GetAttribute("class")
                Return _schemaClassName
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                If _properties Is Nothing Then _properties = New PropertyCollection(Bind())
                Return _properties
            End Get
        End Property

        ' AppCreate3(AppMode, AppPoolId, bCreatePool): makes this directory an application in the given pool,
        ' creating the pool under the service's AppPools container when asked and missing.
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args As Object()) As Object
            ' The framework's Invoke passes any method name on to the ADSI object; this one
            ' accepts only AppCreate3 and throws a COMException for every other name.
            If Not String.Equals(methodName, "AppCreate3", StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException("Unknown name.", &H80020006)
            End If
            Dim doc = MetabaseFile.Load()
            Dim node = MetabaseFile.Find(doc, _path)
            If node Is Nothing Then Throw MetabaseFile.NotFound()
            Dim service = _path.Substring(0, _path.IndexOf("/W3SVC", StringComparison.OrdinalIgnoreCase) + 6)
            Dim pool = CStr(args(1))
            If CBool(args(2)) AndAlso MetabaseFile.Find(doc, service & "/AppPools/" & pool) Is Nothing Then
                MetabaseFile.Add(doc, service & "/AppPools/" & pool, "IIsApplicationPool")
            End If
            MetabaseFile.SetValues(node, "AppRoot", New List(Of Object) From {"/LM" & _path.Substring(service.Length - 6)})
            MetabaseFile.SetValues(node, "AppIsolated", New List(Of Object) From {CStr(args(0))})
            MetabaseFile.SetValues(node, "AppPoolId", New List(Of Object) From {pool})
            MetabaseFile.Save(doc)
            Return Nothing
        End Function

        Public Sub CommitChanges()
            Dim doc = MetabaseFile.Load()
            Dim node As XmlElement
            If _isNew Then
                If MetabaseFile.Find(doc, _path) IsNot Nothing Then
                    Throw New COMException("Cannot create a file when that file already exists.", &H800700B7)
                End If
                node = MetabaseFile.Add(doc, _path, _schemaClassName)
                _isNew = False
            Else
                node = Bind(doc)
            End If
            If _properties IsNot Nothing Then
                For Each p In _properties.Values
                    MetabaseFile.SetValues(node, p.Key, p.Value.Values)
                Next
            End If
            MetabaseFile.Save(doc)
        End Sub

        Private Function Bind(Optional ByVal doc As XmlDocument = Nothing) As XmlElement
            Dim node = MetabaseFile.Find(If(doc, MetabaseFile.Load()), _path)
            If node Is Nothing Then Throw MetabaseFile.NotFound()
            Return node
        End Function
    End Class

    Public Class DirectoryEntries
        Private ReadOnly _parent As DirectoryEntry

        Friend Sub New(ByVal parent As DirectoryEntry)
            _parent = parent
        End Sub

        ' As ADSI's Create, this binds the parent; the new entry is written by its CommitChanges.
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            If Not DirectoryEntry.Exists(_parent.MetabasePath) Then Throw MetabaseFile.NotFound()
            Return New DirectoryEntry(_parent.MetabasePath & "/" & name, schemaClassName)
        End Function
    End Class

    Public Class PropertyCollection
        Friend ReadOnly Values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal node As XmlElement)
            If node Is Nothing Then Return
            For Each p As XmlElement In node.SelectNodes("property")
                ' Every value is read back as the element's text, so a numeric or boolean property
                ' comes out as a String, whereas ADSI returns IIS metabase values as typed
                ' objects.
                Values(p.GetAttribute("name")) = New PropertyValueCollection(p.SelectNodes("value").Cast(Of XmlNode)().Select(Function(v) CObj(v.InnerText)).ToList())
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                If Not Values.ContainsKey(propertyName) Then Values(propertyName) = New PropertyValueCollection(New List(Of Object))
                Return Values(propertyName)
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Friend ReadOnly Values As List(Of Object)

        Friend Sub New(ByVal values As List(Of Object))
            Me.Values = values
        End Sub

        ''' <summary>
        ''' Values can only be read or replaced by index here; the framework's Value property, Add
        ''' and the other collection members are not present.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return Values(index)
            End Get
            Set(ByVal value As Object)
                Values(index) = value
            End Set
        End Property
    End Class

    ' The store: <metabase><entry path=".." class=".."><property name=".."><value>..</value></property></entry></metabase>
    Friend NotInheritable Class MetabaseFile
        Friend Shared ReadOnly FileName As String = Path.Combine("C:\NinjaAutoprovAppData\", "iis_metabase.xml")

        Friend Shared Function Load() As XmlDocument
            Dim doc As New XmlDocument()
            If File.Exists(FileName) Then
                doc.LoadXml(File.ReadAllText(FileName))
            Else
                doc.LoadXml("<metabase/>")
                Add(doc, "IIS://localhost/W3SVC/AppPools", "IIsApplicationPools")
                Add(doc, "IIS://localhost/W3SVC/1/Root", "IIsWebVirtualDir")
            End If
            Return doc
        End Function

        Friend Shared Sub Save(ByVal doc As XmlDocument)
            Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            doc.Save(FileName)
        End Sub

        ' Metabase paths are not case-sensitive.
        Friend Shared Function Find(ByVal doc As XmlDocument, ByVal entryPath As String) As XmlElement
            For Each e As XmlElement In doc.DocumentElement.SelectNodes("entry")
                If String.Equals(e.GetAttribute("path"), entryPath, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
            Return Nothing
        End Function

        Friend Shared Function Add(ByVal doc As XmlDocument, ByVal entryPath As String, ByVal schemaClassName As String) As XmlElement
            Dim e = doc.CreateElement("entry")
            e.SetAttribute("path", entryPath)
            e.SetAttribute("class", schemaClassName)
            doc.DocumentElement.AppendChild(e)
            Return e
        End Function

        Friend Shared Sub SetValues(ByVal node As XmlElement, ByVal name As String, ByVal values As List(Of Object))
            Dim p = node.SelectNodes("property").Cast(Of XmlElement)().FirstOrDefault(Function(x) String.Equals(x.GetAttribute("name"), name, StringComparison.OrdinalIgnoreCase))
            If p Is Nothing Then
                p = node.OwnerDocument.CreateElement("property")
                p.SetAttribute("name", name)
                node.AppendChild(p)
            End If
            p.RemoveAll()
            p.SetAttribute("name", name)
            For Each v In values
                p.AppendChild(node.OwnerDocument.CreateElement("value")).InnerText = CStr(v)
            Next
        End Sub

        Friend Shared Function NotFound() As COMException
            Return New COMException("The system cannot find the path specified.", &H80070003)
        End Function
    End Class

End Namespace
