' Stand-in for IIS's Microsoft.Web.Administration: configuration files and their elements, kept
' as XML.

''' <summary>
''' One configuration file, read when it is opened and written only by Save. A missing file reads
''' as an empty configuration.
''' </summary>
Public NotInheritable Class Configuration

    Friend ReadOnly FilePath As String
    Private ReadOnly Document As XDocument

    Friend Sub New(filePath As String)
        Me.FilePath = filePath
        Document = If(IO.File.Exists(filePath), XDocument.Load(filePath),
                      New XDocument(New XElement("configuration")))
    End Sub

    Public Function GetSection(sectionPath As String) As ConfigurationElement
        Return GetSection(sectionPath, Nothing)
    End Function

    ''' <summary>
    ''' Always gives a section: a missing one is added, empty, and is written only by Save. With
    ''' a location path, the section lies under the location element of that path.
    ''' </summary>
    Public Function GetSection(sectionPath As String, locationPath As String) As ConfigurationElement
        Dim parent = Document.Root
        If locationPath IsNot Nothing Then
            parent = ConfigurationElement.GetChild(parent, "location", "path", locationPath)
        End If
        For Each name In sectionPath.Split("/"c)
            parent = ConfigurationElement.GetChild(parent, name)
        Next
        Return New ConfigurationElement(parent)
    End Function

    Friend Sub Save()
        Document.Save(FilePath)
    End Sub

End Class

''' <summary>
''' One element of a configuration file. Attribute values are read as text; a missing attribute
''' gives Nothing.
''' </summary>
Public Class ConfigurationElement

    ' The attributes that the schema knows, whether or not an element sets them.
    Private Shared ReadOnly Schema As New HashSet(Of String)(StringComparer.Ordinal) From {
        "preloadEnabled", "startMode"}

    Friend ReadOnly Element As XElement

    Friend Sub New(element As XElement)
        Me.Element = element
    End Sub

    Public ReadOnly Property ElementTagName As String
        Get
            Return Element.Name.LocalName
        End Get
    End Property

    ''' <summary>
    ''' Nothing for a name that the schema does not know.
    ''' </summary>
    Public ReadOnly Property Attributes(name As String) As ConfigurationAttribute
        Get
            Return If(Schema.Contains(name), New ConfigurationAttribute(name), Nothing)
        End Get
    End Property

    Default Public Property Item(attributeName As String) As Object
        Get
            Return GetAttributeValue(attributeName)
        End Get
        Set(value As Object)
            SetAttributeValue(attributeName, value)
        End Set
    End Property

    Public Function GetAttributeValue(attributeName As String) As Object
        Return Element.Attribute(attributeName)?.Value
    End Function

    Public Sub SetAttributeValue(attributeName As String, value As Object)
        Element.SetAttributeValue(attributeName, value)
    End Sub

    Public Function GetCollection() As ConfigurationElementCollection
        Return New ConfigurationElementCollection(Element)
    End Function

    ''' <summary>
    ''' The first child of that name, and of that key when one is given; a missing one is added.
    ''' </summary>
    Friend Shared Function GetChild(parent As XElement, name As String,
                                    Optional keyName As String = Nothing,
                                    Optional key As String = Nothing) As XElement
        Dim child = parent.Elements(name).FirstOrDefault(
            Function(e) keyName Is Nothing OrElse CStr(e.Attribute(keyName)) = key)
        If child Is Nothing Then
            child = New XElement(name)
            If keyName IsNot Nothing Then child.SetAttributeValue(keyName, key)
            parent.Add(child)
        End If
        Return child
    End Function

End Class

Public NotInheritable Class ConfigurationAttribute

    Public ReadOnly Property Name As String

    Friend Sub New(name As String)
        Me.Name = name
    End Sub

End Class

''' <summary>
''' The child elements of one element that have one tag name, or all of them when the tag name is
''' Nothing, each read through Wrap.
''' </summary>
Public Class ConfigurationElementCollectionBase(Of T As ConfigurationElement)
    Implements IEnumerable(Of T)

    Friend ReadOnly Parent As XElement
    Private ReadOnly TagName As String
    Private ReadOnly KeyName As String
    Private ReadOnly Wrap As Func(Of XElement, T)

    Friend Sub New(parent As XElement, tagName As String, keyName As String, wrap As Func(Of XElement, T))
        Me.Parent = parent
        Me.TagName = tagName
        Me.KeyName = keyName
        Me.Wrap = wrap
    End Sub

    ''' <summary>
    ''' The entry whose key, ignoring case, is key; Nothing when there is none.
    ''' </summary>
    Default Public ReadOnly Property Item(key As String) As T
        Get
            Return Me.FirstOrDefault(
                Function(e) String.Equals(e.GetAttributeValue(KeyName), key, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Function Add(key As String) As T
        Dim child As New XElement(TagName, New XAttribute(KeyName, key))
        Parent.Add(child)
        Return Wrap(child)
    End Function

    Public Sub Remove(element As T)
        element.Element.Remove()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Dim children = If(TagName Is Nothing, Parent.Elements(), Parent.Elements(TagName))
        Return children.Select(Wrap).GetEnumerator()
    End Function

    Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>
''' All child elements of a section, such as the add elements of appSettings.
''' </summary>
Public NotInheritable Class ConfigurationElementCollection
    Inherits ConfigurationElementCollectionBase(Of ConfigurationElement)

    Friend Sub New(parent As XElement)
        MyBase.New(parent, Nothing, Nothing, Function(e) New ConfigurationElement(e))
    End Sub

    Public Function CreateElement(elementTagName As String) As ConfigurationElement
        Return New ConfigurationElement(New XElement(elementTagName))
    End Function

    Public Overloads Sub Add(element As ConfigurationElement)
        Parent.Add(element.Element)
    End Sub

End Class
