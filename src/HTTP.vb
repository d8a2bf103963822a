' Downloads one HTTP resource on a background thread, either into a string decoded as UTF-8 or by
' appending its raw bytes to a local file. All settings and results live in the single
' DownLoadInformation structure, and the properties only read or write its fields.
' DownloadToString and DownloadToFile clear the per-download results and start inDownload on a new
' thread. inDownload records the response details, reads the body in chunks and reports through
' the four events. Every event runs on that worker thread, not on the caller's, and Abort is
' checked between reads.
Imports System.Text
Imports System.IO

Public Class HTTP
#Region "Events"

    Public Event DownloadStarted()
    ''' <summary>
    ''' Arguments are the bytes from the latest read, the running total, and the length the server
    ''' reported.
    ''' </summary>
    Public Event DownloadProgress(ByVal iByteCount As Integer, ByVal iPosition As Integer, ByVal iLength As Integer)
    Public Event DownloadError(ByVal sErr As String)
    ''' <summary>
    ''' Raised on the worker thread after the response is closed, when FileData or the local file is
    ''' final.
    ''' </summary>
    Public Event DownloadComplete()
#End Region
    ''' <summary>
    ''' Because this structure sits in a field, each assignment through it changes it in place;
    ''' copying it to a local variable would give a detached copy.
    ''' </summary>
    Public DownLoadInformation As DownLoadInfo = New DownLoadInfo

#Region "Properties"
    ''' <summary>
    ''' DefaultValue attributes only inform designers and serializers; the actual starting values
    ''' come from ResetAll.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property StatusDescription() As String
        Get
            Return DownLoadInformation.m_StatusDescription
        End Get
    End Property

    ''' <summary>
    ''' Holds the numeric status as text, so HttpStatusCode.OK is stored as "200".
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property StatusCode() As String
        Get
            Return DownLoadInformation.m_StatusCode
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property Server() As String
        Get
            Return DownLoadInformation.m_Server
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property ResponseUri() As String
        Get
            Return DownLoadInformation.m_ResponseUri
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property ProtocolVersion() As String
        Get
            Return DownLoadInformation.m_ProtocolVersion
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property Method() As String
        Get
            Return DownLoadInformation.m_Method
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property LastModified() As String
        Get
            Return DownLoadInformation.m_LastModified
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property ContentEncoding() As String
        Get
            Return DownLoadInformation.m_ContentEncoding
        End Get
    End Property

    ''' <summary>
    ''' Given to HttpWebRequest.Timeout in milliseconds, so the 10000 set by ResetAll is ten
    ''' seconds.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.Int32), "10000")> _
    Public Property Timeout() As Integer
        Get
            Return DownLoadInformation.m_Timeout
        End Get
        Set(ByVal Value As Integer)
            DownLoadInformation.m_Timeout = Value
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public Property Referer() As String
        Get
            Return DownLoadInformation.m_Referer
        End Get
        Set(ByVal Value As String)
            DownLoadInformation.m_Referer = Value
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(System.Boolean), "False")> _
    Public Property KeepAlive() As Boolean
        Get
            Return DownLoadInformation.m_KeepAlive
        End Get
        Set(ByVal Value As Boolean)
            DownLoadInformation.m_KeepAlive = Value
        End Set
    End Property

    ''' <summary>
    ''' ResetDownLoadInfo clears this when a download starts, so set it only after calling
    ''' DownloadToString or DownloadToFile.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.Boolean), "False")> _
    Public Property Abort() As Boolean
        Get
            Return DownLoadInformation.m_Abort
        End Get
        Set(ByVal Value As Boolean)
            DownLoadInformation.m_Abort = Value
        End Set
    End Property

    ''' <summary>
    ''' ResetAll leaves this untouched, so the worker thread gets whatever name was last assigned
    ''' here.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.String), "WebDownload")> _
    Public Property ThreadName() As String
        Get
            Return DownLoadInformation.m_ThreadName
        End Get
        Set(ByVal Value As String)
            DownLoadInformation.m_ThreadName = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled only in string mode, and it grows chunk by chunk while the download runs.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public ReadOnly Property FileData() As String
        Get
            Return DownLoadInformation.m_FileData
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.Int32), "0")> _
    Public ReadOnly Property BytesRead() As Integer
        Get
            Return DownLoadInformation.m_BytesRead
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "none")> _
    Public ReadOnly Property FileType() As String
        Get
            Return DownLoadInformation.m_FileType
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.Int32), "0")> _
    Public ReadOnly Property FileLength() As Integer
        Get
            Return DownLoadInformation.m_FileLength
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.Int32), "0")> _
    Public ReadOnly Property FilePosition() As Integer
        Get
            Return DownLoadInformation.m_FilePosition
        End Get
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public Property RemoteFile() As String
        Get
            Return DownLoadInformation.m_RemoteFile
        End Get
        Set(ByVal Value As String)
            DownLoadInformation.m_RemoteFile = Value
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(System.String), "")> _
    Public Property LocalFile() As String
        Get
            Return DownLoadInformation.m_LocalFile
        End Get
        Set(ByVal Value As String)
            DownLoadInformation.m_LocalFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read asks for Buffersize - 1 bytes, so with a value below 2 the first read returns
    ''' nothing or throws.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.Int32), "1024")> _
    Public Property Buffersize() As Integer
        Get
            Return DownLoadInformation.m_Buffersize
        End Get
        Set(ByVal Value As Integer)
            DownLoadInformation.m_Buffersize = Value
        End Set
    End Property

    ''' <summary>
    ''' DownloadToString and DownloadToFile overwrite this, so it only matters when inDownload is
    ''' called directly.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(System.Boolean), "False")> _
    Public Property ToFile() As Boolean
        Get
            Return DownLoadInformation.m_ToFile
        End Get
        Set(ByVal Value As Boolean)
            DownLoadInformation.m_ToFile = Value
        End Set
    End Property
#End Region

    Sub New()
        MyBase.New()

        ResetAll()

    End Sub

#Region "Constructor and Initializer"
    ''' <summary>
    ''' Restores every setting and result to its starting value, except ThreadName and ClientThread.
    ''' </summary>
    Public Sub ResetAll()

        DownLoadInformation.m_BytesRead = 0
        DownLoadInformation.m_Buffersize = 1024
        DownLoadInformation.m_FileData = ""
        DownLoadInformation.m_FileLength = 0
        DownLoadInformation.m_FilePosition = 0
        DownLoadInformation.m_FileType = "none"
        DownLoadInformation.m_LocalFile = ""
        DownLoadInformation.m_RemoteFile = ""
        DownLoadInformation.m_ToFile = False
        DownLoadInformation.m_Abort = False
        DownLoadInformation.m_KeepAlive = False
        DownLoadInformation.m_Referer = ""
        DownLoadInformation.m_Timeout = 10000
        DownLoadInformation.m_ContentEncoding = ""
        DownLoadInformation.m_LastModified = ""
        DownLoadInformation.m_Method = ""
        DownLoadInformation.m_ProtocolVersion = ""
        DownLoadInformation.m_ResponseUri = ""
        DownLoadInformation.m_Server = ""
        DownLoadInformation.m_StatusCode = ""
        DownLoadInformation.m_StatusDescription = ""

    End Sub
    ''' <summary>
    ''' Clears only the per-download results and Abort, keeping the address, local path, buffer
    ''' size, mode, keep-alive, referer and timeout for the next run.
    ''' </summary>
    Public Sub ResetDownLoadInfo()
        DownLoadInformation.m_BytesRead = 0
        DownLoadInformation.m_FileData = ""
        DownLoadInformation.m_FileLength = 0
        DownLoadInformation.m_FilePosition = 0
        DownLoadInformation.m_FileType = "none"
        DownLoadInformation.m_Abort = False
        DownLoadInformation.m_ContentEncoding = ""
        DownLoadInformation.m_LastModified = ""
        DownLoadInformation.m_Method = ""
        DownLoadInformation.m_ProtocolVersion = ""
        DownLoadInformation.m_ResponseUri = ""
        DownLoadInformation.m_Server = ""
        DownLoadInformation.m_StatusCode = ""
        DownLoadInformation.m_StatusDescription = ""
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Returns at once, and FileData is complete when DownloadComplete fires. Start another
    ''' download only after DownloadComplete or DownloadError, because every worker thread writes
    ''' the same DownLoadInformation fields.
    ''' </summary>
    Public Sub DownloadToString()
        DownLoadInformation.m_ToFile = False
        ResetDownLoadInfo()
        DownLoadInformation.ClientThread = New System.Threading.Thread(AddressOf inDownload)
        DownLoadInformation.ClientThread.Name = DownLoadInformation.m_ThreadName
        DownLoadInformation.ClientThread.Start()
    End Sub

    ''' <summary>
    ''' LocalFile is opened in append mode for each chunk, so an existing file keeps its old
    ''' contents and the download is added after them.
    ''' </summary>
    Public Sub DownloadToFile()
        DownLoadInformation.m_ToFile = True
        ResetDownLoadInfo()
        DownLoadInformation.ClientThread = New System.Threading.Thread(AddressOf inDownload)
        DownLoadInformation.ClientThread.Name = DownLoadInformation.m_ThreadName
        DownLoadInformation.ClientThread.Start()
    End Sub

    ''' <summary>
    ''' Calling this directly runs the download synchronously on the caller's thread.
    ''' </summary>
    Public Sub inDownload()
        Dim webResp As Net.HttpWebResponse = Nothing
        Dim respStream As Stream = Nothing
        Try
            If DownLoadInformation.m_Abort Then Exit Sub
            ' VB array bounds are inclusive, so with the default 1024 both arrays hold 1025
            ' elements, while each read fills at most 1023.
            Dim buffer(DownLoadInformation.m_Buffersize) As Byte
            Dim chars(DownLoadInformation.m_Buffersize) As Char
            Dim textDecoder As Decoder = Text.Encoding.UTF8.GetDecoder()
            Dim chunkText As String
            ' An empty or malformed RemoteFile throws here and is reported through DownloadError.
            Dim webReq As Net.HttpWebRequest = Net.HttpWebRequest.Create(DownLoadInformation.m_RemoteFile)
            With webReq
                .KeepAlive = DownLoadInformation.m_KeepAlive
                .Referer = DownLoadInformation.m_Referer
                .Timeout = DownLoadInformation.m_Timeout
            End With

            ' Error statuses such as 404 make GetResponse throw a WebException, so the header
            ' fields below stay empty in that case.
            webResp = webReq.GetResponse()
            respStream = webResp.GetResponseStream()
            With webResp
                DownLoadInformation.m_ContentEncoding = .ContentEncoding
                DownLoadInformation.m_LastModified = .LastModified
                DownLoadInformation.m_Method = .Method
                DownLoadInformation.m_ProtocolVersion = .ProtocolVersion.ToString()
                DownLoadInformation.m_ResponseUri = .ResponseUri.ToString()
                DownLoadInformation.m_Server = .Server
                DownLoadInformation.m_StatusCode = CInt(.StatusCode)
                DownLoadInformation.m_StatusDescription = .StatusDescription
            End With

            ' ContentLength is -1 when the server sends no length, so the length passed to
            ' DownloadProgress can be -1.
            DownLoadInformation.m_FileLength = webResp.ContentLength
            DownLoadInformation.m_FileType = webResp.ContentType

            ' Raised once the headers have arrived, before any body bytes are read.
            RaiseEvent DownloadStarted()

            Do
                ' After an abort the code still closes the stream and raises DownloadComplete.
                If DownLoadInformation.m_Abort Then Exit Do
                ' The 100 ms pause per read limits throughput: with the default buffer, at most
                ' 1023 bytes per 100 ms, about 10 KB per second.
                System.Threading.Thread.Sleep(100)
                ' Read returns 0 only at the end of the stream; that zero ends the loop and also
                ' makes the decoder below flush any bytes it holds. Example: 2500 bytes, with each
                ' read returning as much as allowed, give reads of 1023, 1023, 454 and 0, and
                ' positions of 1023, 2046, 2500 and 2500.
                DownLoadInformation.m_BytesRead = respStream.Read(buffer, 0, DownLoadInformation.m_Buffersize - 1)
                DownLoadInformation.m_FilePosition += DownLoadInformation.m_BytesRead
                ' String mode reads the text as UTF-8; the decoder keeps a character that two
                ' reads split until its last byte comes. File mode writes the raw bytes.
                ' The buffer still holds bytes from earlier reads past this point, so only the
                ' count just read is decoded.
                chunkText = New String(chars, 0, textDecoder.GetChars(buffer, 0, BytesRead, chars, 0, BytesRead = 0))
                If (Not DownLoadInformation.m_ToFile) Then
                    'Adding to data String
                    DownLoadInformation.m_FileData += chunkText
                Else
                    'Writing Bytestream to File
                    Using writeStream As New FileStream(DownLoadInformation.m_LocalFile, FileMode.Append, FileAccess.Write)
                        ' Only the count just read is written, and the final zero-byte pass still
                        ' opens the file, so the file is created even for an empty body.
                        writeStream.Write(buffer, 0, DownLoadInformation.m_BytesRead)
                    End Using
                End If
                ' Fires once per read, including the final zero-byte read.
                RaiseEvent DownloadProgress(DownLoadInformation.m_BytesRead, DownLoadInformation.m_FilePosition, DownLoadInformation.m_FileLength)
            Loop Until DownLoadInformation.m_BytesRead = 0
            respStream.Close()
            webResp.Close()
            ' Clearing the references keeps the Finally block from closing them a second time.
            webResp = Nothing
            respStream = Nothing
            RaiseEvent DownloadComplete()

        Catch ex As Exception
            ' Any failure ends here, including one thrown by an event handler, and ex.ToString
            ' gives the type, message and stack trace.
            RaiseEvent DownloadError(ex.ToString)
        Finally
            ' Frees the connection when a read, a write or a handler failed before the close above.
            If respStream IsNot Nothing Then respStream.Close()
            If webResp IsNot Nothing Then webResp.Close()
        End Try
    End Sub

#End Region

#Region "Variables"
    Structure DownLoadInfo
        Public m_RemoteFile As String
        Public m_LocalFile As String
        Public m_Buffersize As Integer
        Public m_FilePosition As Integer
        Public m_BytesRead As Integer
        Public m_FileLength As Integer
        Public m_ToFile As Boolean
        Public m_ThreadName As String
        Public m_Abort As Boolean
        Public ClientThread As Threading.Thread
        Public m_KeepAlive As Boolean
        Public m_Referer As String
        Public m_Timeout As Integer
        Public m_FileData As String
        Public m_FileType As String

        Public m_ContentEncoding As String
        Public m_LastModified As String
        Public m_Method As String
        Public m_ProtocolVersion As String
        Public m_ResponseUri As String
        Public m_Server As String
        Public m_StatusCode As String
        Public m_StatusDescription As String
    End Structure
#End Region

End Class
