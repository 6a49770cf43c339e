' Keeps string settings as child elements of a "settings" root in an XML file in the application
' data folder, with each key as an element name and its text in a "value" attribute. The
' constructor builds the path, moves a file over from the old data folder, and loads the document;
' it writes an empty settings document first when the file is missing or is not well-formed XML.
' ReadSetting, WriteSetting, RemoveSetting and RemoveAllSettings act only on the in-memory
' document, and Flush writes it back to disk. Object settings live in separate files named by
' appending the key to the settings path, and helper methods serialize objects to and from named
' files as XML or binary.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Namespace FileTransferApp
Public Class IsoStoreSettings
    ''' <summary>
    ''' Every setting read, write and removal works on this document, and nothing reaches disk until
    ''' Flush.
    ''' </summary>
    Private m_XmlDocument As New XmlDocument()
    ''' <summary>
    ''' Full settings path, also used as the name prefix of object-setting files, e.g. a path ending
    ''' "settings.xml" with key "Window" gives a file ending "settings.xmlWindow".
    ''' </summary>
    Private m_strFile As String

    ''' <summary>
    ''' File is a bare file name, combined with both the current and the old application data
    ''' folders.
    ''' </summary>
    Public Sub New(ByVal File As String)


        Dim xmlTextReader As XmlTextReader = Nothing
        Try

            Dim AppData As String = clsTraceLog.AppDataPath()
            Dim OldAppDatapath As String = IO.Path.Combine(clsTraceLog.OldAppDataPath(), File)
            m_strFile = IO.Path.Combine(AppData, File)

            ' A file at the old location is moved only once. It is copied only when no file exists
            ' at the new path, so the current settings win. The old file is then deleted; when the
            ' copy fails, it is kept for the next start.
            If System.IO.File.Exists(OldAppDatapath) Then
                Try
                    If Not System.IO.File.Exists(m_strFile) Then System.IO.File.Copy(OldAppDatapath, m_strFile)
                    System.IO.File.Delete(OldAppDatapath)
                Catch ex As Exception

                End Try

            End If
            ' When neither the current file nor a moved one exists, opening with FileMode.Open
            ' throws FileNotFoundException, and the first Catch creates the empty document.
            Dim fs As New System.IO.FileStream(m_strFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)


            xmlTextReader = New XmlTextReader(fs)
            ' With no resolver, the reader does not fetch external resources such as DTDs while
            ' loading.
            xmlTextReader.XmlResolver = Nothing
            m_XmlDocument.Load(xmlTextReader)

            xmlTextReader.Close()
        Catch exFileNotFound As System.IO.FileNotFoundException
            ' Create empty doc
            Dim fs As New System.IO.FileStream(m_strFile, System.IO.FileMode.Create)
            ' Writes a file holding only an empty settings root, so the "/settings/..." lookups
            ' and DocumentElement.AppendChild have a root to use; a Nothing encoding makes the
            ' writer use UTF-8.
            Dim xmlWrite As New XmlTextWriter(fs, Nothing) With {
                .Formatting = Formatting.Indented,
                .Indentation = 8
            }

            xmlWrite.WriteStartDocument()
            xmlWrite.WriteStartElement("settings")
            xmlWrite.WriteEndElement()
            xmlWrite.Flush()
            xmlWrite.Close()

            ' The file just written is read back, so the in-memory document matches the disk.
            fs = New System.IO.FileStream(m_strFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            xmlTextReader = New XmlTextReader(fs)
            xmlTextReader.XmlResolver = Nothing
            m_XmlDocument.Load(xmlTextReader)

            xmlTextReader.Close()
        Catch exXml As System.Xml.XmlException
            Try
                ' The failed reader still holds the file open for reading, so it is closed before
                ' FileMode.Create reopens the file for writing; any failure from Close is ignored.
                xmlTextReader.Close()
            Catch
            End Try

            ' Create empty doc
            Dim fs As New System.IO.FileStream(m_strFile, System.IO.FileMode.Create)
            Dim xmlWrite As New XmlTextWriter(fs, Nothing) With {
                .Formatting = Formatting.Indented,
                .Indentation = 8
            }

            xmlWrite.WriteStartDocument()
            xmlWrite.WriteStartElement("settings")
            xmlWrite.WriteEndElement()
            xmlWrite.Flush()
            xmlWrite.Close()

            fs = New System.IO.FileStream(m_strFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            xmlTextReader = New XmlTextReader(fs)
            xmlTextReader.XmlResolver = Nothing
            m_XmlDocument.Load(xmlTextReader)

            xmlTextReader.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Strips every "!" so the key can serve as both the XPath step and the element name, e.g.
    ''' "Last!Host" becomes "LastHost"; keys differing only by "!" share one element.
    ''' </summary>
    Private Function convertKey(key As String) As String
        Return key.Replace("!", "")
    End Function
    Public Function ReadSetting(ByVal Key As String, Optional ByVal defaultValue As String = "") As String
        ' The key is looked up as a direct child of the root, and only the first match is used.
        Dim nde As XmlNode = m_XmlDocument.SelectSingleNode("/settings/" & convertKey(Key))

        If nde Is Nothing Then
            ' No setting record, return default
            Return defaultValue
        End If

        Return nde.Attributes("value").Value
    End Function

    Public Sub WriteSetting(ByVal Key As String, ByVal Value As String)
        Dim nde As XmlNode = m_XmlDocument.SelectSingleNode("/settings/" & convertKey(Key))

        If nde Is Nothing Then
            ' A new key is appended as the last child of the root, e.g. WriteSetting("Host",
            ' "srv") adds <Host value="srv" />.
            Dim nde2 As XmlElement = m_XmlDocument.CreateElement(convertKey(Key))
            nde2.SetAttribute("value", Value)

            m_XmlDocument.DocumentElement.AppendChild(nde2)
        Else
            ' An existing element has its value replaced in place, so repeated writes to one key
            ' never add duplicates.
            nde.Attributes("value").Value = Value
        End If
    End Sub

    ''' <summary>
    ''' Reads the file at the settings path plus Key with XmlSerializer for type t; a missing file
    ''' or any error gives Nothing, since the empty Catch leaves val unset.
    ''' </summary>
    Public Function ReadObjSetting(Of t)(ByVal Key As String, Optional ByVal defaultValue As t = Nothing) As t

        If String.IsNullOrEmpty(m_strFile & Key) Then Return Nothing

        If Not System.IO.File.Exists(m_strFile & Key) Then Return Nothing
        Dim val As t
        val = Nothing
        Try


            Dim tmp As System.Xml.XmlDocument
            tmp = New System.Xml.XmlDocument
            tmp.XmlResolver = Nothing

            ' The file is loaded into an XmlDocument first, and its OuterXml text is what the
            ' serializer reads.
            tmp.Load(m_strFile & Key)
            Dim xmlString = tmp.OuterXml

            ' Use the XmlSerializer class to deserialize the XML text
            ' read through a StringReader object.
            Using stringReader As New System.IO.StringReader(xmlString)

                '  Now we'll create a type for our class using the GetType operator:
                Dim theType As System.Type = GetType(t)

                '  Create a new XmlSerializer object like so:
                Dim serializer As New System.Xml.Serialization.XmlSerializer(theType)

                '  XmlReader gives us a quick, read-only, forward-only way
                '  to grab a stream of XML data.
                Using reader As XmlTextReader = New XmlTextReader(stringReader)
                    reader.XmlResolver = Nothing

                    '  The final step is to call Deserialize and cast the
                    '  XmlSerializer results to the proper type.
                    val = DirectCast(serializer.Deserialize(reader), t)

                    '  Clean up after ourselves...
                    reader.Close()
                End Using

                stringReader.Close()
            End Using
        Catch ex As Exception

        End Try

        Return val

    End Function
    ''' <summary>
    ''' Reads the file at the settings path plus Key with BinaryFormatter, the format
    ''' WriteObjSetting writes; a missing file or any error, including a failed cast to t, gives
    ''' Nothing.
    ''' </summary>
    Public Function ReadObjSettingBinary(Of t)(ByVal Key As String, Optional ByVal defaultValue As t = Nothing) As t


        Try

            Dim filePath = m_strFile & Key
            If String.IsNullOrEmpty(filePath) Then Return Nothing

            If Not System.IO.File.Exists(filePath) Then Return Nothing
            Dim val As t
            val = Nothing

            Using stream As FileStream = File.OpenRead(filePath)
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                val = CType(formatter.Deserialize(stream), t)
                stream.Close()

            End Using
            Return val


        Catch ex As Exception


        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' The old file for Key is deleted before writing; if Value is Nothing, SerializeObjectBinary
    ''' writes nothing, so no file remains and later reads return Nothing.
    ''' </summary>
    Public Sub WriteObjSetting(Of t)(ByVal Key As String, ByVal Value As t)

        If Not System.IO.File.Exists(m_strFile & Key) Then
            SerializeObjectBinary(Value, m_strFile & Key)

        Else

            System.IO.File.Delete(m_strFile & Key)
            SerializeObjectBinary(Value, m_strFile & Key)

        End If

    End Sub

    ''' <summary>
    ''' Removes the key only when both the root and its element exist, so a missing key does
    ''' nothing; the change stays in memory until Flush.
    ''' </summary>
    Public Sub RemoveSetting(ByVal Key As String)
        Dim nds As XmlNode = m_XmlDocument.SelectSingleNode("/settings")
        Dim nde As XmlNode = m_XmlDocument.SelectSingleNode("/settings/" & convertKey(Key))

        If (Not nds Is Nothing) AndAlso Not nde Is Nothing Then
            nds.RemoveChild(nde)
        End If
    End Sub

    Public Sub Flush()
        ' FileMode.Create truncates the file, so the whole document is rewritten with the same
        ' 8-space indented layout the constructor uses.
        Dim fs As New System.IO.FileStream(m_strFile, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Dim xmlWrite As XmlTextWriter = New XmlTextWriter(fs, Nothing)

        xmlWrite.Formatting = Formatting.Indented
        xmlWrite.Indentation = 8

        m_XmlDocument.Save(xmlWrite)
        xmlWrite.Close()
        fs.Close()
    End Sub

    ''' <summary>
    ''' RemoveAll clears the root's children and attributes but keeps the root element, so later
    ''' writes still have somewhere to append.
    ''' </summary>
    Public Sub RemoveAllSettings()
        Dim nds As XmlNode = m_XmlDocument.SelectSingleNode("/settings")
        If Not nds Is Nothing Then
            nds.RemoveAll()
        End If
    End Sub
    ''' <summary>
    ''' Serialize an object into an XML document.
    ''' </summary>
    ''' <param name="serializableObject">Object to serialize.</param>
    ''' <param name="fileName">XML document to contain the output.</param>
    Public Sub SerializeObject(Of T)(ByVal serializableObject As T,
     ByVal fileName As String)
        ' A Nothing object writes no file and raises no error.
        If serializableObject Is Nothing Then
            Exit Sub
        End If

        Dim helperDoc As New XmlDocument
        Try
            ' The serializer is built from the runtime type rather than T, so a derived object
            ' keeps its extra members.
            Dim serializer As New XmlSerializer(serializableObject.GetType)
            Using memStream As New MemoryStream()
                serializer.Serialize(memStream, serializableObject)
                ' The stream is rewound so XmlDocument loads from the start; saving through the
                ' document writes the result to fileName.
                memStream.Position = 0
                helperDoc.Load(memStream)
                helperDoc.Save(fileName)
                memStream.Close()
            End Using
        Catch ex As Exception

            ' Errors reach the caller, while the binary helpers only log theirs.
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' File.Create overwrites any existing file, and errors are logged through clsTraceLog and not
    ''' passed on.
    ''' </summary>
    Public Sub SerializeObjectBinary(Of T)(ByVal serializableObject As T, ByVal fileName As String)
        If serializableObject Is Nothing Then
            Exit Sub
        End If
        Try
            Using ms As IO.FileStream = File.Create(fileName)
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                formatter.Serialize(ms, serializableObject)
                ms.Close()
            End Using
        Catch ex As Exception
            clsTraceLog.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing for an empty name, a missing file or a failed read, and failures are logged.
    ''' </summary>
    Public Function DeSerializeObjectBinary(Of T)(ByVal fileName As String) As T
        If String.IsNullOrEmpty(fileName) Then Return Nothing

        If Not System.IO.File.Exists(fileName) Then Return Nothing
        Dim val As T
        val = Nothing
        Try


            Using ms As IO.FileStream = File.OpenRead(fileName)
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                val = CType(formatter.Deserialize(ms), T)
                ms.Close()
            End Using
        Catch ex As Exception
            clsTraceLog.LogError(ex)
        End Try
        Return val
    End Function
    ''' <summary>
    ''' Same steps as ReadObjSetting, but on a path given by the caller; errors are ignored and give
    ''' Nothing.
    ''' </summary>
    Public Function DeSerializeObject(Of T)(ByVal fileName As String) As T

        If String.IsNullOrEmpty(fileName) Then Return Nothing

        If Not System.IO.File.Exists(fileName) Then Return Nothing
        Dim val As T
        val = Nothing
        Try


            Dim tmp As System.Xml.XmlDocument
            tmp = New System.Xml.XmlDocument
            tmp.XmlResolver = Nothing

            tmp.Load(fileName)
            Dim xmlString = tmp.OuterXml

            ' Use the XmlSerializer class to deserialize the XML text
            ' read through a StringReader object.
            Using stringReader As New System.IO.StringReader(xmlString)

                '  Now we'll create a type for our class using the GetType operator:
                Dim theType As System.Type = GetType(T)

                '  Create a new XmlSerializer object like so:
                Dim serializer As New System.Xml.Serialization.XmlSerializer(theType)

                '  XmlReader gives us a quick, read-only, forward-only way
                '  to grab a stream of XML data.
                Using reader As XmlTextReader = New XmlTextReader(stringReader)
                    reader.XmlResolver = Nothing

                    '  The final step is to call Deserialize and cast the
                    '  XmlSerializer results to the proper type.
                    val = DirectCast(serializer.Deserialize(reader), T)

                    '  Clean up after ourselves...
                    reader.Close()
                End Using

                stringReader.Close()
            End Using
        Catch ex As Exception

        End Try

        Return val


    End Function


End Class
End Namespace
