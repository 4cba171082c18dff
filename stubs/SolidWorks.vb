' Stand-in for the SOLIDWORKS CAD system and its API (SolidWorks.Interop.sldworks and swconst), with
' only the members that Form7 calls. A document is the data of its file, and the stand-in's file
' format is gzip: OpenDoc6 unpacks a gzip file and SaveAs4 writes the data gzip-compressed.

Namespace SolidWorks.Interop.swconst

    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    Public Enum swOpenDocOptions_e
        swOpenDocOptions_Silent = 1
    End Enum

    Public Enum swSaveAsVersion_e
        swSaveAsCurrentVersion = 0
    End Enum

    Public Enum swSaveAsOptions_e
        swSaveAsOptions_Silent = 1
    End Enum

End Namespace

Namespace SolidWorks.Interop.sldworks

    <ProgId("SldWorks.Application")>
    Public Class SldWorks

        Private ReadOnly OpenDocs As New List(Of ModelDoc2)

        ''' <summary>The last opened document that is not yet closed, else Nothing.</summary>
        Public ReadOnly Property ActiveDoc As ModelDoc2
            Get
                If OpenDocs.Count = 0 Then Return Nothing
                Return OpenDocs(OpenDocs.Count - 1)
            End Get
        End Property

        ''' <summary>There is no window, so there is nothing to show or hide.</summary>
        Public Sub DocumentVisible(ByVal Visible As Boolean, ByVal Type As Integer)
        End Sub

        ''' <summary>Nothing when the file is missing or the type is swDocNONE.</summary>
        Public Function OpenDoc6(ByVal FileName As String, ByVal Type As Integer, ByVal Options As Integer,
                                 ByVal Configuration As String, ByRef Errors As Integer,
                                 ByRef Warnings As Integer) As ModelDoc2
            If Type = swconst.swDocumentTypes_e.swDocNONE OrElse Not File.Exists(FileName) Then Return Nothing
            Dim doc As New ModelDoc2(FileName, File.ReadAllBytes(FileName))
            OpenDocs.Add(doc)
            Return doc
        End Function

        Public Sub CloseDoc(ByVal Name As String)
            OpenDocs.RemoveAll(Function(doc) String.Equals(doc.PathName, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

    End Class

    Public Class ModelDoc2

        Friend PathName As String
        Private ReadOnly Data As Byte()

        Friend Sub New(ByVal PathName As String, ByVal FileData As Byte())
            Me.PathName = PathName
            Data = FileData
            If FileData.Length >= 2 AndAlso FileData(0) = &H1F AndAlso FileData(1) = &H8B Then
                Using zip As New GZipStream(New MemoryStream(FileData), CompressionMode.Decompress), unpacked As New MemoryStream()
                    zip.CopyTo(unpacked)
                    Data = unpacked.ToArray()
                End Using
            End If
        End Sub

        ''' <summary>Writes the data gzip-compressed to Name, where the document then stands.</summary>
        Public Function SaveAs4(ByVal Name As String, ByVal Version As Integer, ByVal Options As Integer,
                                ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
            Using zip As New GZipStream(File.Create(Name), CompressionMode.Compress)
                zip.Write(Data, 0, Data.Length)
            End Using
            PathName = Name
            Return True
        End Function

    End Class

End Namespace
