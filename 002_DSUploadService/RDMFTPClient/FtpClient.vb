Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Plain FTP client on one control connection, with each transfer in passive mode. A command the
''' server refuses leaves its reply in MessageString; one that succeeds empties it.
''' </summary>
Public Class FtpClient
    Private m_strHost As String
    Private m_strRemotePath As String
    Private m_strUsername As String
    Private m_strPassword As String
    Private m_intPort As Integer
    Private m_objControl As TcpClient
    Private m_objReader As StreamReader
    Private m_objWriter As StreamWriter

    Public MessageString As String = ""
    ''' <summary>
    ''' True while the control connection is open.
    ''' </summary>
    Public Connected As Boolean = False

    Public Sub New(ByVal host As String, ByVal remotePath As String, ByVal username As String, _
                   ByVal password As String, ByVal port As Integer)
        m_strHost = host
        m_strRemotePath = remotePath
        m_strUsername = username
        m_strPassword = password
        m_intPort = port
    End Sub

    ''' <summary>
    ''' Connects, logs in and changes to the remote path. A connection that cannot be made throws.
    ''' </summary>
    Public Function Login() As Boolean
        m_objControl = New TcpClient(m_strHost, m_intPort)
        Connected = True
        m_objReader = New StreamReader(m_objControl.GetStream(), Encoding.ASCII)
        m_objWriter = New StreamWriter(m_objControl.GetStream(), Encoding.ASCII)
        m_objWriter.NewLine = vbCrLf
        m_objWriter.AutoFlush = True
        If Not Check(ReadReply(), "2") Then Return False

        Dim strReply As String = SendCommand("USER " & m_strUsername)
        ' 331 asks for the password; 230 means none is needed.
        If strReply.StartsWith("3") Then strReply = SendCommand("PASS " & m_strPassword)
        Return Check(strReply, "2") AndAlso Check(SendCommand("CWD " & m_strRemotePath), "2")
    End Function

    ''' <summary>
    ''' Stores the file under its own file name, taken after the last "\" or "/".
    ''' </summary>
    Public Sub UploadFile(ByVal localPath As String)
        Dim strName As String = localPath.Substring(localPath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        Transfer("STOR " & strName, localPath, True)
    End Sub

    ''' <summary>
    ''' localPath is written only once the server starts sending the file.
    ''' </summary>
    Public Sub DownloadFile(ByVal remoteName As String, ByVal localPath As String)
        Transfer("RETR " & remoteName, localPath, False)
    End Sub

    Public Sub DeleteFile(ByVal remoteName As String)
        Check(SendCommand("DELE " & remoteName), "2")
    End Sub

    Public Sub CloseConnection()
        SendCommand("QUIT")
        m_objControl.Close()
        Connected = False
    End Sub

    Private Sub Transfer(ByVal strCommand As String, ByVal strLocalPath As String, ByVal blnUpload As Boolean)
        ' Binary type, so the file arrives byte for byte.
        If Not Check(SendCommand("TYPE I"), "2") Then Return
        Dim strReply As String = SendCommand("PASV")
        If Not Check(strReply, "2") Then Return

        ' The reply holds (h1,h2,h3,h4,p1,p2): the address and port of the data connection.
        Dim strParts() As String = strReply.Split("("c, ")"c)(1).Split(","c)
        Dim objData As New TcpClient(String.Join(".", strParts, 0, 4), CInt(strParts(4)) * 256 + CInt(strParts(5)))
        Try
            ' A 1xx reply means the server opens the transfer.
            If Not Check(SendCommand(strCommand), "1") Then Return
            If blnUpload Then
                Using objFile As FileStream = File.OpenRead(strLocalPath)
                    objFile.CopyTo(objData.GetStream())
                End Using
            Else
                Using objFile As FileStream = File.Create(strLocalPath)
                    objData.GetStream().CopyTo(objFile)
                End Using
            End If
            ' Closing the data connection ends the transfer; the server then confirms it.
            objData.Close()
            Check(ReadReply(), "2")
        Finally
            objData.Close()
        End Try
    End Sub

    Private Function SendCommand(ByVal strCommand As String) As String
        m_objWriter.WriteLine(strCommand)
        Return ReadReply()
    End Function

    ''' <summary>
    ''' Returns the last line of the reply: a multi-line reply starts "nnn-" and ends with "nnn ".
    ''' </summary>
    Private Function ReadReply() As String
        Dim strLine As String = m_objReader.ReadLine()
        If strLine.Length > 3 AndAlso strLine.Chars(3) = "-"c Then
            Dim strEnd As String = strLine.Substring(0, 3) & " "
            Do
                strLine = m_objReader.ReadLine()
            Loop Until strLine.StartsWith(strEnd)
        End If
        Return strLine
    End Function

    Private Function Check(ByVal strReply As String, ByVal strCodeStart As String) As Boolean
        If strReply.StartsWith(strCodeStart) Then
            MessageString = ""
            Return True
        End If
        MessageString = strReply
        Return False
    End Function
End Class
