' Keeps an XML log file of Error, Info and Warning entries in a given directory, under a given or
' default log name plus ".Log". Both constructors run Initialise, which loads the existing file or
' builds a new document whose root element is named after the application, then saves it at once.
' Each Write call builds an entry element with Message, Date and Time children, appends it to the
' root and rewrites the whole file. Failures are caught and turned into False results or into
' Status and ErrorMessage. Setting ErrorMessage also writes an Error entry, so SetError logs its
' own message whenever the document is loaded.
Option Explicit On 
Option Strict On

Imports System
Imports System.Xml
Imports System.IO


Public Class ErrorLog

    ' ====================================================================================================
    ' Class variables
    ' ====================================================================================================
    ' Standard error variables
    Private m_strErrorMessage As String
    ' Class specific error variables
    Private m_strErrorLogDirectory As String
    ''' <summary>
    ''' Set to STATUS_VALID only at the end of Initialise, after the document is obtained and the
    ''' first Save is attempted. That Save reports failure only through a return value that
    ''' Initialise ignores.
    ''' </summary>
    Private m_lngStatus As ClassStatus
    ''' <summary>
    ''' Stays Nothing until GetErrorLog succeeds. WriteEntry checks for Nothing and returns False,
    ''' so writes on a log that failed to load only return False.
    ''' </summary>
    Private m_objErrorLog As XmlDocument
    Private m_strErrorLogName As String

    ' ====================================================================================================
    ' Class constants
    ' ====================================================================================================
    Private Const m_strERROR_LOG_FILE_NAME_EXTENSION As String = ".Log"
    ''' <summary>
    ''' Default log name used by the two-argument constructor, giving the file name "Error.Log".
    ''' </summary>
    Private Const m_strERROR_LOG_FILE_NAME As String = "Error"

    ' ====================================================================================================
    ' Private node names for the structure of the Error log xml document.
    ' ====================================================================================================
    Private Const m_strNODE_ERROR As String = "Error"
    Private Const m_strNODE_INFO As String = "Info"
    Private Const m_strNODE_WARNING As String = "Warning"
    Private Const m_strNODE_MESSAGE As String = "Message"
    Private Const m_strNODE_DATE As String = "Date"
    Private Const m_strNODE_TIME As String = "Time"

    ' ====================================================================================================
    ' Enumerations
    ' ====================================================================================================
    Public Enum ClassStatus
        ''' <summary>
        ''' STATUS_VALID is reached only through Initialise. Every error path sets STATUS_INVALID.
        ''' </summary>
        STATUS_VALID = 1
        STATUS_INVALID = -1
    End Enum

    Public Enum ClassResult
        RESULT_SUCESSFUL = 1
        RESULT_ERROR_GENERAL = -1
    End Enum

    ' ====================================================================================================
    ' constructors
    ' ====================================================================================================

    ' **** Initialise with a specific error log name
    Public Sub New(ByVal v_strErrorLogName As String, ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String)
        MyBase.New()
        Try
            ' Initialise catches its own exceptions and reports them through SetError and a
            ' Boolean result, which is discarded here. Callers must read Status after construction
            ' to learn whether the log is usable.
            Initialise(v_strErrorLogName, v_strErrorLogDirectory, v_strApplicationName)
            Return
        Catch exception As Exception
            SetError(exception.ToString)
            Return
        End Try
    End Sub

    ' **** Initialise with default error file name
    Public Sub New(ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String)
        MyBase.New()

        Try
            ' Same as the other constructor, but the log name is the constant "Error".
            Initialise(m_strERROR_LOG_FILE_NAME, v_strErrorLogDirectory, v_strApplicationName)
            Return
        Catch exception As Exception
            SetError(exception.ToString)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Status is set before ErrorMessage because the ErrorMessage setter writes an Error entry into
    ''' the log. With no loaded document that write returns False, and the message is kept only in
    ''' memory.
    ''' </summary>
    Protected Sub SetError(ByVal v_strErrorMessage As String)
        Status = ClassStatus.STATUS_INVALID
        ErrorMessage = v_strErrorMessage
    End Sub

    ' ====================================================================================================
    ' Public API
    ' ====================================================================================================
    Public Function WriteError(ByVal v_strErrorMessage As String) As Boolean
        Return WriteEntry(m_strNODE_ERROR, v_strErrorMessage)
    End Function

    Public Function WriteInfo(ByVal v_strInfoMessage As String) As Boolean
        Return WriteEntry(m_strNODE_INFO, v_strInfoMessage)
    End Function

    Public Function WriteWarning(ByVal v_strWarningMessage As String) As Boolean
        Return WriteEntry(m_strNODE_WARNING, v_strWarningMessage)
    End Function

    ' ====================================================================================================
    ' Private API
    ' ====================================================================================================
    ' **** Appends an entry named v_strNodeName (Error, Info or Warning) and saves the log.
    Private Function WriteEntry(ByVal v_strNodeName As String, ByVal v_strErrorMessage As String) As Boolean
        Dim objErrorNode As XmlNode

        Try
            If m_objErrorLog Is Nothing Then Return False

            ' Date and time come from two separate reads of DateTime.Now, formatted with the
            ' current culture's long date and long time patterns. For example, WriteWarning("Disk
            ' low") appends Warning containing Message with a CDATA "Disk low", then Date, then
            ' Time.
            objErrorNode = GetErrorNode(m_objErrorLog.DocumentElement, v_strNodeName, v_strErrorMessage, _
                                        DateTime.Now.ToLongDateString, DateTime.Now.ToLongTimeString)
            If objErrorNode Is Nothing Then Return False

            m_objErrorLog.DocumentElement.AppendChild(objErrorNode)

            ' The result of Save is not checked, so True means the entry was added to the
            ' in-memory document. A failed disk write is not reported by this method.
            Save()
            Return True
        Catch exception As Exception
            Return False
        End Try
    End Function

    Private Function Initialise(ByVal v_strErrorLogName As String, ByVal v_strErrorLogDirectory As String, _
                                ByVal v_strApplicationName As String) As Boolean
        Try
            m_strErrorLogName = v_strErrorLogName
            m_strErrorLogDirectory = v_strErrorLogDirectory

            ' GetErrorLog builds the path from the two fields assigned just above, so those
            ' assignments must come first.
            m_objErrorLog = GetErrorLog(v_strApplicationName)
            If m_objErrorLog Is Nothing Then
                Status = ClassStatus.STATUS_INVALID
                Return False
            End If

            ' Saving here creates the file on disk as soon as the log is constructed, or rewrites
            ' an existing one unchanged.
            Save()

            Status = ClassStatus.STATUS_VALID

            Return True
        Catch exception As Exception
            SetError(exception.ToString)
            Return False
        End Try

    End Function

    Private Function ErrorLogPath() As String
        Try
            ' For a directory "Logs" and the log name "Error", this gives "Logs\Error.Log" on
            ' Windows. If Path.Combine throws, the empty string returned makes File.Exists false,
            ' and the later Save fails and is caught.
            Return Path.Combine(ErrorLogDirectory, ErrorLogFileName)
        Catch exception As Exception
            Return ""
        End Try
    End Function

    ' ----------------------------------------------------------------------------------------------------
    ' The Error log file structure is xml.
    ' ----------------------------------------------------------------------------------------------------
    Private Function GetErrorLog(ByVal v_strApplicationName As String) As XmlDocument
        Try
            Dim objErrorLog As New XmlDocument
            Dim objErrorLogElement As XmlElement

            ' With no resolver, loading the file does not fetch external DTDs or entities.
            objErrorLog.XmlResolver = Nothing

            ' **** Load the Xml if it exists.
            If File.Exists(ErrorLogPath) = True Then
                ' When the file already exists, its root element is kept as it is, and the
                ' application name argument is not used. ApplicationName then reports the root
                ' name found in the file.
                objErrorLog.Load(ErrorLogPath)
            Else
                objErrorLogElement = objErrorLog.CreateElement(v_strApplicationName)
                ' Inserting after Nothing puts the element first in the empty document, making it
                ' the root element that entries are appended to.
                objErrorLog.InsertAfter(objErrorLogElement, Nothing)
            End If

            Return objErrorLog
        Catch exception As Exception
            Return Nothing
        End Try
    End Function

    ' ----------------------------------------------------------------------------------------------------
    ' The Error log file structure is xml.
    ' ----------------------------------------------------------------------------------------------------
    Private Function GetErrorNode(ByVal v_objParentNode As XmlNode, ByVal v_strNodeName As String, ByVal v_strMessage As String, _
                                    ByVal v_strDate As String, ByVal v_strTime As String) As XmlNode
        Dim objChildNode As XmlNode

        Try
            ' **** Get the Error, Info or Warning node.
            objChildNode = GetSetNode(v_objParentNode.OwnerDocument, v_strNodeName, "", False)
            If objChildNode Is Nothing Then Return Nothing

            ' **** Set the Error details.
            If SetDetailsNode(objChildNode, v_strMessage, v_strDate, v_strTime) = True Then
                Return objChildNode
            Else
                Return Nothing
            End If

        Catch exception As Exception
            Return Nothing
        End Try
    End Function

    ' ----------------------------------------------------------------------------------------------------
    ' Set the value of the member nodes.
    ' ----------------------------------------------------------------------------------------------------
    Private Function SetDetailsNode(ByVal v_objParent As XmlNode, _
                                    ByVal v_strMessage As String, _
                                    ByVal v_strDate As String, _
                                    ByVal v_strTime As String) As Boolean
        Dim objMessageNode As XmlNode
        Dim objDateNode As XmlNode
        Dim objTimeNode As XmlNode

        Try
            ' Only the message is wrapped in CDATA, so markup characters in caller text are stored
            ' literally. The date and time strings go through InnerXml and must therefore parse as
            ' XML text.
            objMessageNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_MESSAGE, v_strMessage, True)
            objDateNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_DATE, v_strDate, False)
            objTimeNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_TIME, v_strTime, False)

            ' **** Append the Details.
            v_objParent.AppendChild(objMessageNode)
            v_objParent.AppendChild(objDateNode)
            v_objParent.AppendChild(objTimeNode)

            Return True
        Catch exception As Exception
            Return False
        End Try
    End Function

    ' ----------------------------------------------------------------------------------------------------
    ' Create a node with the given name and set its value.
    ' ----------------------------------------------------------------------------------------------------
    Private Function GetSetNode(ByVal v_objErrorLog As XmlDocument, _
                                ByVal v_strNodeName As String, _
                                ByVal v_NodeValue As String, _
                                ByVal v_blnCDATA As Boolean) As XmlNode
        Dim objNewNode As XmlNode
        Dim objCDataNode As XmlNode

        Try
            ' **** Create the new node with the specified name.
            objNewNode = v_objErrorLog.CreateElement(v_strNodeName)
            If objNewNode Is Nothing Then Return Nothing

            ' **** Set the value of the new node.
            If v_NodeValue <> "" Then
                If v_blnCDATA = True Then
                    objCDataNode = v_objErrorLog.CreateCDataSection(v_NodeValue)
                    objNewNode.AppendChild(objCDataNode)
                Else
                    ' InnerXml parses the value as markup. A value containing an unescaped "<" or
                    ' "&" throws, which makes this method return Nothing.
                    objNewNode.InnerXml = v_NodeValue
                End If
            End If

            Return objNewNode
        Catch exception As Exception
            Return Nothing
        End Try
    End Function


    ' ----------------------------------------------------------------------------------------------------
    ' Save the document to disk
    ' ----------------------------------------------------------------------------------------------------
    Private Function [Save]() As Boolean
        Try
            ' The whole document is written over the file on every call, so each new entry
            ' rewrites all earlier entries as well.
            m_objErrorLog.Save(ErrorLogPath)
            Return True
        Catch exception As Exception
            Return False
        End Try
    End Function

    ' ====================================================================================================
    ' Properties
    ' ====================================================================================================
    Public ReadOnly Property ErrorLogName() As String
        Get
            Return m_strErrorLogName
        End Get
    End Property

    Public ReadOnly Property ErrorLogDirectory() As String
        Get
            Return m_strErrorLogDirectory
        End Get
    End Property

    Public ReadOnly Property ErrorLogFileName() As String
        Get
            ' Combines the name with the fixed extension, so a log name "Error" gives "Error.Log".
            Return ErrorLogName & m_strERROR_LOG_FILE_NAME_EXTENSION
        End Get
    End Property

    ' **** This property is about an error
    Public Property ErrorMessage() As String
        Get
            Try
                Return m_strErrorMessage
            Catch exception As Exception
                Return "Error getting error message"
            End Try
        End Get
        Set(ByVal Value As String)
            m_strErrorMessage = Value   ' Save locally
            WriteError(Value)           ' Write it into the error log - This does not set this MESSAGE property
        End Set
    End Property

    Public Property Status() As ClassStatus
        Get
            Try
                Return m_lngStatus
            Catch exception As Exception
                Return ClassStatus.STATUS_INVALID
            End Try
        End Get
        Set(ByVal Value As ClassStatus)
            Try
                m_lngStatus = Value
            Catch exception As Exception
                ' Assigning ErrorMessage here also logs the exception text as an Error entry
                ' before the status is marked invalid.
                ErrorMessage = exception.ToString
                m_lngStatus = ClassStatus.STATUS_INVALID
            End Try
        End Set
    End Property

    Public ReadOnly Property ApplicationName() As String
        Get
            Try
                ' This is the root element name, taken either from the loaded file or from the
                ' application name given when the document was first created. It is "" when no
                ' document was loaded.
                Return m_objErrorLog.DocumentElement.Name
            Catch exception As Exception
                Return ""
            End Try
        End Get
    End Property

End Class
