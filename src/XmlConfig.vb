' Keeps settings in one XmlDocument addressed by path strings. Setters go through
' SelectOrCreateNode, which builds any missing elements along a DataNode-parsed path and writes
' the value as the last node's inner text. Getters run the path as an XPath query and convert the
' text found, falling back to a default, zero, False or an empty string when nothing matches. The
' document is either built fresh with a declaration and root or loaded from a string or a file.
' Only a file load or a Save stores a filename, which SaveToSourcePath needs; DataNode overloads
' pass path.ToString() to the string versions.
Imports System.Xml

''' <summary>
''' Represents an XML document based settings store.
''' </summary>
Friend NotInheritable Class XmlConfig

    Private xmlDoc As XmlDocument
    Private filename As String

    ''' <summary>
    ''' Creates a new document with a declaration and a root element.
    ''' </summary>
    ''' <param name="root">The name of the root element.</param>
    Public Sub New(ByVal root As String)

        Me.xmlDoc = New XmlDocument()
        Dim declaration As XmlDeclaration = Me.xmlDoc.CreateXmlDeclaration(StringResolver.Lookup(1016152833), StringResolver.Lookup(1016152855), Nothing)
        Dim rootNode As XmlElement = Me.xmlDoc.CreateElement(root)
        ' DocumentElement is still Nothing here, and InsertBefore with a Nothing reference node
        ' appends, so the declaration becomes the first child and the root follows it.
        Me.xmlDoc.InsertBefore(declaration, Me.xmlDoc.DocumentElement)
        Me.xmlDoc.AppendChild(rootNode)

    End Sub

    ''' <summary>
    ''' Loads a document from memory or from a file.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="input"></param>
    Public Sub New(ByVal source As XmlSourceMode, ByVal input As String)

        Me.xmlDoc = New XmlDocument()
        ' Any mode other than Memory is taken as a file path. A string load returns before
        ' filename is set, so SaveToSourcePath throws until Save names a file.
        If source = XmlSourceMode.Memory Then

            Me.xmlDoc.LoadXml(input)
            Return

        End If

        Me.xmlDoc.Load(input)

        ' Set the filename
        Me.filename = input

    End Sub

    Public Sub Save(ByVal filename As String)
        ' The path is stored only after the write returns, so a Save that throws keeps the
        ' previous source path.
        Me.xmlDoc.Save(filename)
        Me.filename = filename
    End Sub

    Public Sub SaveToSourcePath()

        If Me.filename Is Nothing Then
            ' Thrown for documents built from a root name or loaded from a string that have not
            ' been saved yet.
            Throw New Exception(StringResolver.Lookup(1016152875))
        End If

        Me.Save(Me.filename)

    End Sub

    Public Function SetBool(ByVal path As String, ByVal writeValue As Boolean) As Boolean

        ' Missing elements along the path are created first. Booleans are written as True or
        ' False, which Convert.ToBoolean in GetBool reads back.
        Dim node As XmlNode = Me.SelectOrCreateNode(path)
        If node Is Nothing Then
            Return False
        End If

        ' Write
        node.InnerText = writeValue.ToString()

        Return True
    End Function

    Public Function SetInt(ByVal path As String, ByVal writeValue As Integer) As Boolean

        Dim node As XmlNode = Me.SelectOrCreateNode(path)
        If node Is Nothing Then
            Return False
        End If

        ' Write
        node.InnerText = writeValue.ToString()

        Return True

    End Function

    Public Function SetLong(ByVal path As String, ByVal writeValue As Long) As Boolean

        Dim node As XmlNode = Me.SelectOrCreateNode(path)
        If node Is Nothing Then
            Return False
        End If

        ' Write
        node.InnerText = writeValue.ToString()

        Return True

    End Function

    Public Function SetValue(ByVal path As DataNode, ByVal writeValue As String) As Boolean
        Return Me.SetString(path.ToString(), writeValue)
    End Function

    Public Function SetString(ByVal path As String, ByVal writeValue As String) As Boolean

        ' writeValue must not be Nothing, since ToString is called on it.
        Dim node As XmlNode = Me.SelectOrCreateNode(path)
        If node Is Nothing Then
            Return False
        End If

        ' Write
        node.InnerText = writeValue.ToString()

        Return True

    End Function

    Public Function SetBytes(ByVal path As String, ByVal writeValue As Byte()) As Boolean
        ' Stored as Base64 text; GetBytes reverses it.
        Return Me.SetString(path, Convert.ToBase64String(writeValue))
    End Function

    Public Function GetBool(ByVal path As String, ByVal defaultValue As Boolean) As Boolean

        ' Getters pass the path straight to XPath, so an invalid expression throws here, unlike in
        ' CountNodes. A node whose text does not parse, empty text included, makes Convert throw
        ' rather than return the default.
        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return defaultValue
        End If

        ' Read
        Return Convert.ToBoolean(node.InnerText)
    End Function

    Public Function GetBool(ByVal path As String) As Boolean

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return False
        End If

        ' Read
        Return Convert.ToBoolean(node.InnerText)
    End Function

    Public Function GetInt(ByVal path As DataNode, ByVal defaultValue As Integer) As Integer
        Return Me.GetInt(path.ToString(), defaultValue)
    End Function

    Public Function GetInt(ByVal path As String, ByVal defaultValue As Integer) As Integer

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return defaultValue
        End If

        ' Read
        Return Convert.ToInt32(node.InnerText)
    End Function

    Public Function GetInt(ByVal path As DataNode) As Integer
        Return Me.GetInt(path.ToString())
    End Function

    ''' <summary>
    ''' A missing node gives 0, the same as a stored 0; HasNode tells them apart.
    ''' </summary>
    Public Function GetInt(ByVal path As String) As Integer

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return 0
        End If

        ' Read
        Return Convert.ToInt32(node.InnerText)
    End Function

    Public Function GetLong(ByVal path As String, ByVal defaultValue As Long) As Long

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return defaultValue
        End If

        ' Read
        Return Convert.ToInt64(node.InnerText)
    End Function

    Public Function GetLong(ByVal path As String) As Long

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return 0L
        End If

        ' Read
        Return Convert.ToInt64(node.InnerText)
    End Function

    Public Function GetString(ByVal path As DataNode, ByVal defaultValue As String) As String
        Return Me.GetString(path.ToString(), defaultValue)
    End Function

    Public Function GetString(ByVal path As String, ByVal defaultValue As String) As String

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return defaultValue
        End If

        ' Read
        Return node.InnerText
    End Function

    Public Function GetString(ByVal path As DataNode) As String
        Return Me.GetString(path.ToString())
    End Function

    ''' <summary>
    ''' A missing node gives String.Empty, never Nothing.
    ''' </summary>
    Public Function GetString(ByVal path As String) As String

        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        If node Is Nothing Then
            Return String.Empty
        End If

        ' Read
        Return node.InnerText
    End Function

    Public Function GetBytes(ByVal path As String) As Byte()

        ' For a missing node GetString returns String.Empty, which FromBase64String turns into an
        ' empty array.
        Dim text As String = Me.GetString(path)
        If text Is Nothing Then
            Return Nothing
        End If

        ' Transform Base64 back to the original array.
        Return Convert.FromBase64String(text)
    End Function

    Public Function SelectOrCreateNode(ByVal path As String) As XmlNode

        ' DataNode splits the path into items that are walked from the document node down; a path
        ' with no items returns the document itself.
        Dim myPath As DataNode = New DataNode(path)

        ' Cache the current document and last parent.
        Dim document As XmlNode = Me.xmlDoc

        ' Iterate for the path.
        For i As Integer = 0 To myPath.GetCount() - 1

            ' Get the current tag.
            Dim tag As ArrayTypeName = myPath.GetItem(i)

            ' Check if the child node exists.
            Dim childNode As XmlNode = document.SelectSingleNode(tag.ToString())

            ' The lookup uses the item's ToString text, but a new element takes only GetName().
            ' New elements are appended after any existing siblings.
            If childNode Is Nothing Then

                ' Create a new child node and insert it into the document.
                childNode = Me.xmlDoc.CreateElement(tag.GetName())
                ' At the first step the parent is the document, which already holds a root.
                ' XmlDocument allows one document element, so a first item that names a different
                ' root throws.
                document.AppendChild(childNode)

            End If

            ' Iterate into the new child.
            document = childNode

        Next

        ' Return the prospected child node that is to be assigned.
        Return document

    End Function

    ''' <summary>
    ''' Counts the number of nodes, or 0 if the path is invalid.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Public Function CountNodes(ByVal path As String) As Integer

        ' Attempt to select the specified path.
        Dim nodes As XmlNodeList = Nothing

        ' An invalid XPath is caught and counted as 0, the same as no match.
        Try
            nodes = Me.xmlDoc.SelectNodes(path)
        Catch
            Return 0
        End Try

        If nodes Is Nothing Then
            Return 0
        End If

        Return nodes.Count

    End Function

    Public Function CountNodes(ByVal path As DataNode) As Integer
        Return Me.CountNodes(path.ToString())
    End Function

    Public Sub ClearChildren(ByVal path As DataNode)

        ' Select the node
        Dim node As XmlNode = Nothing
        node = Me.xmlDoc.SelectSingleNode(path.ToString())

        '-- Delete --
        If node Is Nothing Then
            Return
        End If
        ' RemoveAll drops child nodes and attributes but keeps the node itself; a missing node is
        ' a no-op.
        node.RemoveAll()

    End Sub

    Public Function GetChildNode(ByVal path As DataNode, ByVal i As Integer) As XmlNode

        ' Check for valid iterations.
        If i < 1 Then
            ' Positions are 1-based: with 3 children, i = 3 returns ChildNodes(2) and i = 4
            ' throws. Children include text and comment nodes, not only elements.
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(1016152309))
        End If

        ' Select the node.
        Dim node As XmlNode = Nothing

        ' An invalid path or no match gives Nothing rather than an exception.
        Try
            node = Me.xmlDoc.SelectSingleNode(path.ToString())
        Catch
            Return Nothing
        End Try

        If node Is Nothing Then
            Return Nothing
        End If

        ' The upper bound is the count of children of the first match.
        If i > node.ChildNodes.Count Then
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(1016152236))
        End If

        Return node.ChildNodes(i - 1)

    End Function

    Public Function HasNode(ByVal path As DataNode) As Boolean
        Return Me.HasNode(path.ToString())
    End Function

    Public Function HasNode(ByVal path As String) As Boolean
        ' Unlike CountNodes, an invalid path throws here.
        Dim node As XmlNode = Me.xmlDoc.SelectSingleNode(path)
        Return node IsNot Nothing
    End Function

    Public Function GetRootName() As String
        ' The root element is read directly, whether or not a declaration precedes it.
        Return Me.xmlDoc.DocumentElement.Name
    End Function

    Public Overrides Function ToString() As String

        ' OuterXml includes the XML declaration when there is one.
        Return Me.xmlDoc.OuterXml

    End Function

    ''' <summary>
    ''' File is 0 and Memory is 1; the loading constructor tests only for Memory.
    ''' </summary>
    Public Enum XmlSourceMode As Integer
        File
        Memory
    End Enum

End Class
