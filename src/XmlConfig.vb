' Keeps string settings in a dictionary that mirrors an XML file whose root element env holds one
' child element per key, with the value as its text. The constructor either creates the file from
' the still-empty dictionary or reads the file into the dictionary. GetData reads only the cached
' dictionary. SetData updates the cache and then patches the one changed element in the file.
' SaveConfigFile rewrites the whole file and, when given a replacement dictionary, reloads the
' cache from what it wrote.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms

Public Class XmlConfig

    Private XmlFilePath As String
    Private mDict As Dictionary(Of String, String)

    Public Sub New(ByVal FilePath As String)
        XmlFilePath = FilePath
        mDict = New Dictionary(Of String, String)

        ' On first use the dictionary is empty, so the new file holds only an empty env element.
        If System.IO.File.Exists(XmlFilePath) = False Then
            SaveConfigFile()
        Else
            LoadConfigFile()
        End If
    End Sub
    Private Sub LoadConfigFile()
        Try
            Dim xmlDoc As New XmlDocument()
            ' Clearing the resolver stops Load from fetching external DTDs or entities.
            xmlDoc.XmlResolver = Nothing
            Dim strElement As String
            Dim strValue As String
            Dim xnode As XmlNode
            Dim xlist As XmlNodeList
            xmlDoc.Load(XmlFilePath)
            xlist = xmlDoc.SelectNodes("/env")
            ' Only the first env element is read, and non-element children such as comments are
            ' skipped.
            For Each xnode In xlist(0).ChildNodes
                If xnode.NodeType <> XmlNodeType.Element Then Continue For
                strElement = xnode.Name
                If xnode.ChildNodes.Count > 0 Then
                    ' Only the first child node's value is taken, so <Port>80</Port> gives "80"
                    ' and an empty element gives "".
                    strValue = xnode.ChildNodes(0).Value
                Else
                    strValue = ""
                End If
                ' A repeated element name makes Add throw, and since only a missing file is
                ' caught, that exception leaves the method.
                mDict.Add(strElement, strValue)
            Next
        Catch ex As System.IO.FileNotFoundException
        End Try
    End Sub
    Private Sub SaveConfigOneItem(ByVal strElementName As String, ByVal strElementValue As String)
        Dim xmlDoc As New XmlDocument()
        Dim xnode As XmlNode
        Dim xText As XmlText
        Dim xlist As XmlNodeList
        Try
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(XmlFilePath)
            ' The key is used directly as an XPath step and an element name, so it must be a valid
            ' XML name.
            xlist = xmlDoc.SelectNodes("/env/" + strElementName)
            If xlist.Count = 0 Then
                xnode = xmlDoc.CreateElement(strElementName)
                xmlDoc.SelectSingleNode("/env").AppendChild(xnode)
                xText = xmlDoc.CreateTextNode(strElementValue)
                xnode.AppendChild(xText)
            Else
                ' An existing element with no text gets a new text node instead of having its
                ' first child overwritten.
                If xlist(0).ChildNodes.Count > 0 Then
                    xlist(0).FirstChild.Value = strElementValue
                Else
                    xText = xmlDoc.CreateTextNode(strElementValue)
                    xlist(0).AppendChild(xText)
                End If
            End If
            xmlDoc.Save(XmlFilePath)
        Catch ex As Exception
            ' Errors are shown rather than rethrown, so SetData still returns True after a failed
            ' write.
            MessageBox.Show(ex.Message, "SaveConfig")
        End Try
    End Sub

    Public Function GetData(ByVal strKey As String, ByVal sDefault As String) As String
        Dim strReturn As String = ""
        ' A missing key yields sDefault, while a stored empty value yields "".
        If mDict.TryGetValue(strKey, strReturn) = False Then Return sDefault
        Return strReturn
    End Function

    Public Function SetData(ByVal strKey As String, ByVal sValue As String) As Boolean
        Dim strCachedValue As String = ""
        Try
            If mDict.TryGetValue(strKey, strCachedValue) = False Then
                mDict.Add(strKey, sValue)
                SaveConfigOneItem(strKey, sValue)
            Else
                ' An unchanged value skips the file write.
                If strCachedValue <> sValue Then
                    mDict(strKey) = sValue
                    SaveConfigOneItem(strKey, sValue)
                End If
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "SetData")
            Return False
        End Try
    End Function

    Public Sub SaveConfigFile(Optional ByVal ht2 As Dictionary(Of String, String) = Nothing)
        Dim dictEnumerator As IDictionaryEnumerator
        If ht2 Is Nothing Then
            dictEnumerator = mDict.GetEnumerator()
        Else
            dictEnumerator = ht2.GetEnumerator()
        End If

        ' Opening the writer truncates the existing file, and a Nothing encoding writes UTF-8.
        Dim xmlWriter As New XmlTextWriter(XmlFilePath, Nothing)
        Try
            xmlWriter.Formatting = Formatting.Indented
            xmlWriter.WriteStartDocument()
            xmlWriter.WriteStartElement("env")
            While dictEnumerator.MoveNext()
                xmlWriter.WriteElementString(dictEnumerator.Key.ToString(), dictEnumerator.Value.ToString())
            End While
            xmlWriter.WriteEndElement()
            xmlWriter.WriteEndDocument()
            xmlWriter.Flush()
        Finally
            xmlWriter.Close()
        End Try
        ' Rebuilding the cache from the file makes it match exactly the entries of ht2 that were
        ' written.
        If ht2 IsNot Nothing Then
            mDict.Clear()
            LoadConfigFile()
        End If
    End Sub


End Class
