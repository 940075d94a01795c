' Keeps a process-wide, in-memory log of messages and errors. Each TORTERIOMessage constructor
' takes its number from a shared counter, stamps the current time and user, and adds itself to a
' shared collection keyed by that number. MessageAdd is the entry point: it filters out
' debug-level messages and picks the constructor by the kind of error object passed. Later readers
' work by ID. MessagesLastID and MessagesErrOccured compare a remembered ID with the newest entry,
' and MessagesShow lists the entries after a given ID in a form. IDs match collection positions
' only while nothing is removed from the collection.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Windows.Forms


Public Class QuateVan

#Region "SubClasses"

    Public Class TORTERIOMessage
        ''' <summary>
        ''' Every overload chains into this constructor, so each message gets the next ID, time and
        ''' user and is registered before its own fields are filled. The first message creates the
        ''' collection and gets ID 1. The key is the ID as text, so a repeated ID would make Add
        ''' fail.
        ''' </summary>
        Public Sub New()
            If pMsgColl Is Nothing Then
                pMsgColl = New Collection
                pMsgCounter = 1
            Else
                pMsgCounter += 1
            End If

            Me.pMsgID = pMsgCounter
            Me.pMsgDateTime = TORTERIODateTimeCurrent()
            Me.pMsgUser = TORTERIOUserCurrent()

            pMsgColl.Add(Me, Me.Key)
        End Sub

        Public Sub New(ByVal MsgStr As String, ByVal MsgSource As String, ByVal MsgType As MsgTypes)
            Me.New()

            Me.Message = MsgStr
            Me.Source = MsgSource
            Me.Type = MsgType

            ' The newest critical ID is cached here so that MessagesLastID can answer its default
            ' case without scanning the collection.
            If MsgType = MsgTypes.IsError_Critical Then
                pMsgCounter_LastErrCritical = Me.pMsgID
            End If
        End Sub

        Public Sub New(ByVal MsgStr As String, ByVal MsgSource As String, ByVal MsgType As MsgTypes, ByVal ErrObj As ErrObject)
            Me.New(MsgStr, MsgSource, MsgType)

            ' The details come from the global Err object, not from the argument, and only while
            ' an error is pending. With Err.Number at 0 the message keeps pErrNumber 0, and no
            ' error block is printed for it.
            If Not (ErrObj Is Nothing) AndAlso (Err.Number <> 0) Then
                Me.pErrNumber = Err.Number
                Me.pErrDescription = Err.Description
                Me.pErrLineNumber = Err.Erl
                Me.pErrSource = Err.Source
            End If
        End Sub

        Public Sub New(ByVal MsgStr As String, ByVal MsgSource As String, ByVal MsgType As MsgTypes, ByVal ExObj As Exception)
            Me.New(MsgStr, MsgSource, MsgType)

            If Not (ExObj Is Nothing) AndAlso Not (ExObj.Message Is Nothing) AndAlso (ExObj.Message.Length > 0) Then
                ' An exception has no Err number or line, so 1023 marks it and -1 stands for no
                ' line. A nonzero number is what makes Show and MessageLong add the error block.
                ' An exception with an empty message is logged without details.
                Me.pErrNumber = 1023
                Me.pErrDescription = ExObj.Message
                Me.pErrLineNumber = -1
                Me.pErrSource = ExObj.Source
                Me.pErrCallStack = ExObj.StackTrace
            End If
        End Sub

        Public Sub Show()
            ' Builds the same text as MessageLong but without the call stack and shows it in a
            ' message box. Any failure while building or showing it is ignored.
            On Error Resume Next

            Dim MsgLongStr As String = ""
            MsgLongStr &= "Message-ID: " & Me.ID & vbNewLine & vbNewLine
            MsgLongStr &= Me.Message & vbNewLine & vbNewLine
            If (Me.pErrNumber <> 0) Then
                MsgLongStr &= "----------" & vbNewLine & _
                        "ErrNr: " & Me.pErrNumber & "    " & Me.pErrSource & " (" & Me.pErrLineNumber & ")" & vbNewLine & _
                        Me.pErrDescription & vbNewLine & _
                        "----------" & vbNewLine & vbNewLine
            End If
            MsgLongStr &= "Source: " & Me.Source & " / Date: " & Me.DateTime & " / User: " & Me.User

            MsgBox(MsgLongStr, , "QuateVan")

            On Error GoTo 0
        End Sub

        'Properties
        Private pMsgID As Integer
        Private pMsgStr As String
        Private pMsgSource As String
        Private pMsgType As MsgTypes
        Private pMsgDateTime As String
        Private pMsgUser As String

        Private pErrNumber As Integer
        Private pErrDescription As String
        Private pErrLineNumber As Integer
        Private pErrSource As String
        ''' <summary>
        ''' Starts as an empty string, so for ErrObject messages MessageLong adds only a blank line
        ''' where the stack would go.
        ''' </summary>
        Private pErrCallStack As String = ""

        Public ReadOnly Property ID() As Integer
            Get
                Return pMsgID
            End Get
        End Property

        Public ReadOnly Property Key() As String
            Get
                Return CStr(Me.ID)
            End Get
        End Property

        Public Property Message() As String
            Get
                Return pMsgStr
            End Get
            Set(ByVal Value As String)
                pMsgStr = Value
            End Set
        End Property

        Public ReadOnly Property MessageLong() As String
            Get
                Dim MsgLongStr As String = ""
                MsgLongStr &= "Message-ID: " & Me.ID & vbNewLine & vbNewLine
                MsgLongStr &= Me.Message & vbNewLine & vbNewLine
                If (Me.pErrNumber <> 0) Then
                    MsgLongStr &= "----------" & vbNewLine & _
                            "ErrNr: " & Me.pErrNumber & "    " & Me.pErrSource & " (" & Me.pErrLineNumber & ")" & vbNewLine & _
                            Me.pErrDescription & vbNewLine & _
                            "----------" & vbNewLine & Me.pErrCallStack & vbNewLine
                End If
                MsgLongStr &= "Source: " & Me.Source & " / Date: " & Me.DateTime & " / User: " & Me.User
                Return MsgLongStr
            End Get
        End Property

        Public Property Source() As String
            Get
                Return pMsgSource
            End Get
            Set(ByVal Value As String)
                pMsgSource = Value
            End Set
        End Property

        Public Property Type() As MsgTypes
            Get
                Return pMsgType
            End Get
            Set(ByVal Value As MsgTypes)
                pMsgType = Value
            End Set
        End Property

        Public ReadOnly Property DateTime() As String
            Get
                Return pMsgDateTime
            End Get
        End Property

        Public ReadOnly Property User() As String
            Get
                Return pMsgUser
            End Get
        End Property
    End Class
#End Region

#Region "Enums"
    ''' <summary>
    ''' The values are ordered by severity, so callers filter with &gt;=. MessageAdd treats anything
    ''' below 16, which covers unknown and IsDebugMessage, as debug output.
    ''' </summary>
    Public Enum MsgTypes As Byte
        unknown = Byte.MinValue
        IsDebugMessage = 1
        IsMessage = 64
        IsError_NonCritical = 160
        IsError_Critical = Byte.MaxValue
    End Enum
#End Region

    'Static Class Members
    Private Const DebugMaxMsgType As Byte = 16  'Byte, 2^n
    ''' <summary>
    ''' Shared by every message. It stays Nothing until the first message is built, so readers check
    ''' for Nothing first.
    ''' </summary>
    Private Shared pMsgColl As Collection
    ''' <summary>
    ''' ID of the most recent message. While nothing is removed, it also equals the collection's
    ''' count.
    ''' </summary>
    Private Shared pMsgCounter As Integer
    Private Shared pDebugLogON As Boolean   'True = Each IsDebugLog will be logged
    ''' <summary>
    ''' ID of the latest IsError_Critical message. It stays 0 until one is logged.
    ''' </summary>
    Private Shared pMsgCounter_LastErrCritical As Long

    Public Shared Function MessageAdd(ByVal MsgStr As String, ByVal MsgSource As String, _
                                      Optional ByVal ErrObj As Object = Nothing, _
                                      Optional ByVal MsgType As MsgTypes = MsgTypes.IsError_Critical, _
                                      Optional ByVal ShowMessage As Boolean = False) As TORTERIOMessage

        'Abhängig von TORTERIOMessage unterschiedlich initialisieren:
        Dim MsgObj As TORTERIOMessage = Nothing

        ' Example: IsMessage (64) is always logged, while IsDebugMessage (1) is logged only when
        ' DebugLogON is set. Otherwise no message is built, ShowMessage has no effect, and the
        ' function returns Nothing.
        If (MsgType >= DebugMaxMsgType) Or DebugLogON Then
            If TypeOf ErrObj Is ErrObject Then
                MsgObj = New TORTERIOMessage(MsgStr, MsgSource, MsgType, DirectCast(ErrObj, ErrObject))
            Else
                If TypeOf ErrObj Is Exception Then
                    MsgObj = New TORTERIOMessage(MsgStr, MsgSource, MsgType, DirectCast(ErrObj, Exception))
                Else
                    MsgObj = New TORTERIOMessage(MsgStr, MsgSource, MsgType)
                End If
            End If
        End If

        ' Only set here: On Error resets Err, which the ErrObject constructor above must
        ' still read. Errors while showing are swallowed.
        On Error Resume Next

        If ShowMessage AndAlso Not (MsgObj Is Nothing) Then MsgObj.Show()

        MessageAdd = MsgObj

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns the ID of the newest message whose type is at or above MsgTypeMin, or -1 when there
    ''' is none. The critical case reads the cached ID instead, so before any critical error it
    ''' returns 0, not -1.
    ''' </summary>
    Public Shared Function MessagesLastID(Optional ByVal MsgTypeMin As MsgTypes = MsgTypes.IsError_Critical) As Long
        MessagesLastID = -1
        'TORTERIOMessage(0) existiert nie
        If MsgTypeMin = MsgTypes.IsError_Critical Then
            MessagesLastID = pMsgCounter_LastErrCritical 'LastID where ImsgType = IsError_Critial is stored during the TORTERIOMessage init (Performance)
        ElseIf Not (pMsgColl Is Nothing) AndAlso (pMsgColl.Count > 0) Then
            ' An Integer index reads the collection by position. Position matches ID because IDs
            ' start at 1 and rise by one with each Add. Walking down from the newest entry, the
            ' loop stops at the first match.
            For i As Integer = pMsgCounter To 1 Step -1
                If CType(pMsgColl(i), TORTERIOMessage).Type >= MsgTypeMin Then
                    MessagesLastID = i
                    Exit For
                End If
            Next
        End If
    End Function

    Public Shared Function MessagesErrOccured(ByVal LastErrID As Long) As Boolean
        ' Callers take MessagesLastID() as a snapshot before some work and pass it here
        ' afterwards. True means a critical message was logged in between.
        MessagesErrOccured = MessagesLastID(MsgTypes.IsError_Critical) > LastErrID
    End Function

    Public Shared Sub MessagesShow(ByVal StartID As Long, Optional ByVal MsgTypeMin As MsgTypes = MsgTypes.IsError_Critical, _
                                   Optional ByRef FormObj As F_MessagesMain = Nothing)

        'Optional Parameter -> Testen mit IsMissing() -> Variant
        'Fehler: Arrays können nicht als Optional deklariert werden - Besser mit Nothing initialisieren und testen

        'Wenn Init in der Parameterdeklaration auftaucht, weigert sich der Compiler.
        Dim frmMsg As F_MessagesMain = CType(IIf(Not FormObj Is Nothing, FormObj, New F_MessagesMain), F_MessagesMain)

        ' StartID is the last ID already seen, so listing starts after it, and values below 1
        ' start at the first message. Example: StartID 3 with five messages visits 4 and 5 and
        ' keeps those whose type is at least MsgTypeMin.
        Dim i As Integer = CInt(IIf(StartID < 1, 1, StartID + 1))
        If Not (pMsgColl Is Nothing) AndAlso (pMsgColl.Count >= StartID) Then
            For j As Long = i To pMsgColl.Count
                If CType(pMsgColl(j), TORTERIOMessage).Type >= MsgTypeMin Then
                    frmMsg.MessagesAddToList(CType(pMsgColl(j), TORTERIOMessage))
                End If
            Next
        End If

        ' A form passed in by the caller is only filled. Only a form created here is shown,
        ' and it is shown modally and released once it is closed.
        If FormObj Is Nothing Then
            frmMsg.ShowDialog()
            frmMsg.Dispose()
        End If

    End Sub

    'Static Class Properties
    Public Shared ReadOnly Property MessageColl() As Collection
        Get
            Return pMsgColl
        End Get
    End Property

    ''' <summary>
    ''' MessageAdd reads this on every call. Setting it to True makes debug-level messages get
    ''' logged as well.
    ''' </summary>
    Public Shared Property DebugLogON() As Boolean
        Get
            Return pDebugLogON
        End Get
        Set(ByVal Value As Boolean)
            pDebugLogON = Value
        End Set
    End Property

    'Services
    Public Shared Function TORTERIODateTimeCurrent() As String
        ' Minute precision as a 12-digit string, so text order matches time order.
        Return Format(Now(), "yyyyMMddHHmm")
    End Function

    Public Shared Function TORTERIOUserCurrent() As String
        Return SystemInformation.UserName & "@" & SystemInformation.ComputerName & "." & SystemInformation.UserDomainName
    End Function

End Class
