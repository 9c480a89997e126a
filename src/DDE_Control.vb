' Wraps the Windows DDEML client API to hold one conversation with a DDE server, identified by a
' service and topic pair. The constructor initializes a DDEML instance and connects, and the
' service and topic string handles stay in fields until DDE_Uninit frees them. Callers read items
' synchronously through DDE_Request and myRequest, or subscribe with DDE_StartAdvise, after which
' DDEML pushes updates into DDECallback, which decodes them and raises Advise when IsHot is set.
' Hot_Advise_Items records subscribed items so DDE_StopAdvise and DDE_StopAllAdvises can end them,
' and Dispose disconnects before uninitializing. Many failures are logged through Log_Control and
' turned into False or empty results rather than thrown.
Option Explicit On
Option Strict On
''' <summary>
''' LockObj, declared next, is Shared, so request handling in myRequest and advise-data handling in
''' DDECallback are serialized across every instance of this class in the process, not only within
''' one conversation.
''' </summary>
Friend Class DDE_Control
    ' odd lock object to avoid dead lock with process objects lock.
    Shared LockObj As New Object
#Region "   Win32 API Section "
    'XTYP_* Is This System A Good Enought ?? 
    Private Const MAGIC_NUMBER As Byte = &H3
    ''' <summary>
    ''' DDEML error codes as returned by DdeGetLastError; ReturnLastError matches them one by one to
    ''' build its message.
    ''' </summary>
    Private Const DMLERR_NO_ERROR As Byte = &H0
    Private Const DMLERR_ADVACKTIMEOUT As Integer = &H4000
    Private Const DMLERR_BUSY As Integer = &H4001
    Private Const DMLERR_DATAACKTIMEOUT As Integer = &H4002
    Private Const DMLERR_DLL_NOT_INITIALIZED As Integer = &H4003
    Private Const DMLERR_DLL_USAGE As Integer = &H4004
    Private Const DMLERR_EXECACKTIMEOUT As Integer = &H4005
    Private Const DMLERR_INVALIDPARAMETER As Integer = &H4006
    Private Const DMLERR_LOW_MEMORY As Integer = &H4007
    Private Const DMLERR_MEMORY_ERROR As Integer = &H4008
    Private Const DMLERR_NOTPROCESSED As Integer = &H4009
    Private Const DMLERR_NO_CONV_ESTABLISHED As Integer = &H400A
    Private Const DMLERR_POKEACKTIMEOUT As Integer = &H400B
    Private Const DMLERR_POSTMSG_FAILED As Integer = &H400C
    Private Const DMLERR_REENTRANCY As Integer = &H400D
    Private Const DMLERR_SERVER_DIED As Integer = &H400E
    Private Const DMLERR_SYS_ERROR As Integer = &H400F
    Private Const DMLERR_UNADVACKTIMEOUT As Integer = &H4010
    Private Const DMLERR_UNFOUND_QUEUE_ID As Integer = &H4011
    Private Const DNS_REGISTER As Long = &H1
    Private Const DNS_UNREGISTER As Long = &H2
    ''' <summary>
    ''' Transaction class bits are ORed into each XTYP code, for example XTYP_CONNECT = &amp;H1060
    ''' Or &amp;H1000 Or &amp;H2 = &amp;H1062, so the Select Case in DDECallback compares against
    ''' the full combined value.
    ''' </summary>
    Private Const XCLASS_BOOL As Long = &H1000
    Private Const XCLASS_DATA As Long = &H2000
    Private Const XCLASS_FLAGS As Long = &H4000
    Private Const XCLASS_NOTIFICATION As Long = &H8000
    Private Const XTYPF_NOBLOCK As Long = &H2
    Private Const XTYP_ADVDATA As Long = (&H4010 Or XCLASS_FLAGS)
    Private Const XTYP_ADVREQ As Long = (&H2020 Or XCLASS_DATA Or XTYPF_NOBLOCK)
    Private Const XTYP_ADVSTART As Long = (&H1030 Or XCLASS_BOOL)
    Private Const XTYP_ADVSTOP As Long = (&H8040 Or XCLASS_NOTIFICATION)
    ''' <summary>
    ''' ORed into XTYP_ADVSTART by DDE_StartAdvise when OnlyRead is set, giving &amp;H1034, which
    ''' asks the server for change notices without the data itself.
    ''' </summary>
    Private Const XTYPF_NODATA As Long = &H4
    Private Const XTYP_CONNECT As Long = (&H1060 Or XCLASS_BOOL Or XTYPF_NOBLOCK)
    Private Const XTYP_CONNECT_CONFIRM As Long = (&H8070 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_DISCONNECT As Long = (&H80C0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_ERROR As Long = &H8002
    Private Const XTYP_EXECUTE As Long = (&H4050 Or XCLASS_FLAGS)
    Private Const XTYP_MASK As Long = &HF0
    Private Const XTYP_MONITOR As Long = (&H80F0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_POKE As Long = (&H4090 Or XCLASS_FLAGS)
    Private Const XTYP_REGISTER As Long = (&H80A0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_REQUEST As Long = (&H20B0 Or XCLASS_DATA)
    Private Const XTYP_SHIFT As Byte = &H4
    Private Const XTYP_UNREGISTER As Long = (&H80D0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_WILDCONNECT As Long = (&H20E2 Or XCLASS_DATA Or XTYPF_NOBLOCK)
    Private Const XTYP_XACT_COMPLETE As Long = (&H8080 Or XCLASS_NOTIFICATION)
    ''' <summary>
    ''' CP_WINANSI is the code page used for every string handle created and for every
    ''' DdeQueryString call in this class.
    ''' </summary>
    Private Const CP_WINANSI As Long = 1004
    Private Const CP_WINUNICODE As Long = 1200
    ''' <summary>
    ''' Every request and advise start asks for CF_TEXT, so item values arrive as byte text that is
    ''' decoded with code page 1255.
    ''' </summary>
    Private Const CF_TEXT As Long = 1
    Private Const CBF_SKIP_ALLNOTIFICATIONS As Long = &H3C0000
    Private Const APPCLASS_MONITOR As Long = &H1
    ''' <summary>
    ''' Combined with MF_POSTMSGS and MF_SENDMSGS in DDE_Init: &amp;H10 Or &amp;H2000000 Or
    ''' &amp;H4000000 = &amp;H6000010.
    ''' </summary>
    Private Const APPCMD_CLIENTONLY As Long = &H10
    Private Const MF_CALLBACKS As Long = &H8000000
    Private Const MF_CONV As Long = &H40000000
    Private Const MF_ERRORS As Long = &H10000000
    Private Const MF_HSZ_INFO As Long = &H1000000
    Private Const MF_LINKS As Long = &H20000000
    Private Const MF_POSTMSGS As Long = &H4000000
    Private Const MF_SENDMSGS As Long = &H2000000
    Private Const TIMEOUT_ASYNC As Long = &HFFFF
    Private Const QID_SYNC As Long = &HFFFF
    ''' <summary>
    ''' DDE_FACK is returned from DDECallback for XTYP_ADVDATA to acknowledge each data notice to
    ''' the server.
    ''' </summary>
    Private Const DDE_FACK As Long = &H8000
    Private Const DDE_FBUSY As Long = &H4000
    Private Const DDE_FNOTPROCESSED As Long = &H0
    ''' <summary>
    ''' DDE_Pause passes EC_DISABLE and DDE_Resume passes EC_ENABLEALL to DdeEnableCallback for the
    ''' current conversation.
    ''' </summary>
    Private Const EC_ENABLEALL As Long = 0
    Private Const EC_DISABLE As Long = &H8

#End Region

#Region "   Properties Section "


#End Region

#Region "   API Definitions Section "

    ''' <summary>
    ''' The declarations below bind DDEML functions in user32; handles travel as IntPtr and the
    ''' instance id as Integer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll")>
    Private Shared Function GetCurrentThreadId() As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeAbandonTransaction(ByVal idInst As Integer, ByVal hConv As IntPtr, ByVal idTransaction As Integer) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeAccessData(ByVal hData As IntPtr, ByRef pcbDataSize As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeAddData(ByVal hData As IntPtr, ByVal pSrc() As Byte, ByVal cb As Integer, ByVal cbOff As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' This overload takes an IntPtr buffer and is the one used, with IntPtr.Zero and length 0, for
    ''' requests and advise starts and stops that send no data.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeClientTransaction(ByVal pData As IntPtr, ByVal cbData As Integer, ByVal hConv As IntPtr, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal wType As Integer, ByVal dwTimeout As Integer, ByRef pdwResult As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeClientTransaction(ByVal pData() As Byte, ByVal cbData As Integer, ByVal hConv As IntPtr, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal wType As Integer, ByVal dwTimeout As Integer, ByRef pdwResult As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeCmpStringHandles(ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeConnect(ByVal idInst As Integer, ByVal hszService As IntPtr, ByVal hszTopic As IntPtr, ByVal pCC As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeConnectList(ByVal idInst As Integer, ByVal hszService As IntPtr, ByVal hszTopic As IntPtr, ByVal hConvList As IntPtr, ByVal pCC As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeCreateDataHandle(ByVal idInst As Integer, ByVal pSrc() As Byte, ByVal cb As Integer, ByVal cbOff As Integer, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal afCmd As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeCreateStringHandle(ByVal idInst As Integer, ByVal psz As String, ByVal iCodePage As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeDisconnect(ByVal hConv As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeDisconnectList(ByVal hConvList As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeEnableCallback(ByVal idInst As Integer, ByVal hConv As IntPtr, ByVal wCmd As Integer) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeFreeDataHandle(ByVal hData As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeFreeStringHandle(ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Called first with a Nothing buffer and cbMax 0 to get the data size, then again with an
    ''' array of that size to copy the bytes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function DdeGetData(ByVal hData As IntPtr, <System.Runtime.InteropServices.Out()> ByVal pDst() As Byte, ByVal cbMax As Integer, ByVal cbOff As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeGetLastError(ByVal idInst As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeImpersonateClient(ByVal hConv As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' pidInst is ByRef so DDEML writes the new instance id straight into g_lInstID; the callback
    ''' delegate must stay reachable while the instance lives, which the DCB field ensures until
    ''' DDE_Uninit.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeInitialize(ByRef pidInst As Integer, ByVal pfnCallback As DdeCallbackDelegate, ByVal afCmd As Integer, ByVal ulRes As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeKeepStringHandle(ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeNameService(ByVal idInst As Integer, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal afCmd As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdePostAdvise(ByVal idInst As Integer, ByVal hszTopic As IntPtr, ByVal hszItem As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeQueryConvInfo(ByVal hConv As IntPtr, ByVal idTransaction As Integer, ByVal pConvInfo As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeQueryNextServer(ByVal hConvList As IntPtr, ByVal hConvPrev As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Fills the StringBuilder with at most cchMax characters, so the item name read in DDECallback
    ''' is bounded by the builder's capacity.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeQueryString(ByVal idInst As Integer, ByVal hsz As IntPtr, ByVal psz As System.Text.StringBuilder, ByVal cchMax As Integer, ByVal iCodePage As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeReconnect(ByVal hConv As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeSetUserHandle(ByVal hConv As IntPtr, ByVal id As Integer, ByVal hUser As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeUnaccessData(ByVal hData As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")>
    Private Shared Function DdeUninitialize(ByVal idInst As Integer) As Boolean
    End Function

#End Region

#Region "   Structs Definitions Section "


    Private Structure CONVCONTEXT
        Dim cb As Long
        Dim wFlags As Long
        Dim wCountryID As Long
        Dim iCodePage As Long
        Dim dwLangID As Long
        Dim dwSecurity As Long
        Dim qos As SECURITY_QUALITY_OF_SERVICE
    End Structure
    Private Structure CONVINFO
        Dim cb As Long
        Dim hUser As Long
        Dim hConvPartner As Long
        Dim hszSvcPartner As Long
        Dim hszServiceReq As Long
        Dim hszTopic As Long
        Dim hszItem As Long
        Dim wFmt As Long
        Dim wType As Long
        Dim wStatus As Long
        Dim wConvst As Long
        Dim wLastError As Long
        Dim hConvList As Long
        Dim ConvCtxt As CONVCONTEXT
        Dim hwnd As Long
        Dim hwndPartner As Long
    End Structure
    Private Structure SECURITY_QUALITY_OF_SERVICE
        Dim Length As Long
        Dim Impersonationlevel As Long
        Dim ContextTrackingMode As Long
        Dim EffectiveOnly As Long
    End Structure
#End Region

    ''' <summary>
    ''' Matches the DDEML callback signature; DCB holds the one instance of it that is handed to
    ''' DdeInitialize.
    ''' </summary>
    Private Delegate Function DdeCallbackDelegate(ByVal uType As Integer, ByVal uFmt As Integer, _
   ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hData As IntPtr, _
   ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr

    Private Delegate Function myRequestDelegate(ByVal item As String, ByVal format As Integer) As Byte()

    ''' <summary>
    ''' Raised from DDECallback with the item name and its decoded value, only while IsHot is True
    ''' and only when the pair differs from the last one raised.
    ''' </summary>
    Friend Event Advise(ByVal Item As String, ByVal Value As String)
    ''' <summary>
    ''' Raised from DDECallback when DDEML reports XTYP_DISCONNECT; being Private, it can be handled
    ''' only inside this class.
    ''' </summary>
    Private Event Disconnected()

#Region "   Variables Section "
    ''' <summary>
    ''' Passed to DdeInitialize and set to Nothing by DDE_Uninit after DdeUninitialize is called,
    ''' whether or not that call succeeded.
    ''' </summary>
    Private DCB As DdeCallbackDelegate = AddressOf DDECallback
    ''' <summary>
    ''' Milliseconds allowed for XTYP_ADVSTART and XTYP_ADVSTOP transactions; DDE_StopAdvise cuts it
    ''' to 2 after repeated stop failures, which also shortens later DDE_StartAdvise calls.
    ''' </summary>
    Public Property TimeOutAdvice As Integer = 500
    ''' <summary>
    ''' Milliseconds allowed for a synchronous XTYP_REQUEST in myRequest: 10 * 1000 = 10000.
    ''' </summary>
    Public Property TimeOutGetData As Integer = 10 * 1000
    ''' <summary>
    ''' When False, DDECallback acknowledges advise data without reading it or raising Advise.
    ''' </summary>
    Public Property IsHot As Boolean = False
#End Region


#Region "   Variables "
    ''' <summary>
    ''' Set only after both string handles were created, and cleared to "" when either creation
    ''' fails.
    ''' </summary>
    Private Service As String
    Private Topic As String
    ''' <summary>
    ''' Overwritten by each operation with a status line; ReturnLastError is the only member that
    ''' returns it.
    ''' </summary>
    Private LastMsg As String
    ''' <summary>
    ''' Zero means no DDEML instance; DDE_Init, DDE_Connect, DDE_Pause and DDE_Resume all test this
    ''' before acting.
    ''' </summary>
    Private g_lInstID As Integer
    ''' <summary>
    ''' Zero means no conversation; DDE_Connect refuses to run while it is set, and DDE_Disconnect
    ''' clears it only on success.
    ''' </summary>
    Private g_hDDEConv As IntPtr
    ''' <summary>
    ''' Service and topic handles are kept for the life of the connection and freed in
    ''' DDE_FreeStringHandles, called from DDE_Uninit.
    ''' </summary>
    Private g_hService As IntPtr
    Private g_hTopic As IntPtr
    ''' <summary>
    ''' Set only by DDE_Connect; Dispose reads it to choose between disconnecting first and
    ''' uninitializing at once.
    ''' </summary>
    Public IsConnected As Boolean = False
    ''' <summary>
    ''' Changed only when DdeEnableCallback succeeds in DDE_Pause or DDE_Resume.
    ''' </summary>
    Public IsPaused As Boolean = False
#End Region
    ''' <summary>
    ''' Connects only if initialization succeeded; both helpers catch and log their own exceptions,
    ''' so construction does not throw on a failed connection and callers must check IsConnected.
    ''' </summary>
    Public Sub New(ByVal Service As String, ByVal Topic As String)
        ' Starts the duplicate filter in DDECallback empty, so the first advise notice is compared
        ' against an empty pair.
        LastDDECallItem = ""
        If DDE_Init() Then
            If Not DDE_Connect(Service, Topic) Then
                IsConnected = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' A connected instance is uninitialized only if the disconnect succeeded; one that never
    ''' connected is uninitialized at once.
    ''' </summary>
    Public Sub Dispose()
        If IsConnected Then
            ' DDE_Uninit is reached only when the disconnect reported success; a failed disconnect
            ' leaves the instance initialized.
            If DDE_Disconnect() Then
                DDE_Uninit()
            End If
        Else
            DDE_Uninit()
        End If
    End Sub


#Region "Public And Friend Function "
    ''' <summary>
    ''' DdeGetLastError both returns and resets the instance's last error, so a second call right
    ''' after a failure reports DMLERR_NO_ERROR.
    ''' </summary>
    Private Function ReturnLastError() As String
        Try
            Dim lError As Long
            lError = DdeGetLastError(g_lInstID)
            ' This numeric form stays only when no case matches; for example a code of &H4009
            ' (16393) replaces it with "TranslateError() DMLERR_NOTPROCESSED".
            LastMsg = "TranslateError() return=" & CStr(lError) & vbNewLine

            Select Case lError
                Case DMLERR_NO_ERROR
                    LastMsg = "TranslateError() DMLERR_NO_ERROR" & vbNewLine

                Case DMLERR_ADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_ADVACKTIMEOUT" & vbNewLine

                Case DMLERR_BUSY
                    LastMsg = "TranslateError() DMLERR_BUSY" & vbNewLine

                Case DMLERR_DATAACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_DATAACKTIMEOUT" & vbNewLine

                Case DMLERR_DLL_NOT_INITIALIZED
                    LastMsg = "TranslateError() DMLERR_NOT_INITIALIZED" & vbNewLine

                Case DMLERR_DLL_USAGE
                    LastMsg = "TranslateError() DMLERR_USAGE" & vbNewLine

                Case DMLERR_EXECACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_EXECACKTIMEOUT" & vbNewLine

                Case DMLERR_INVALIDPARAMETER
                    LastMsg = "TranslateError() DMLERR_INVALIDPARAMETER" & vbNewLine

                Case DMLERR_LOW_MEMORY
                    LastMsg = "TranslateError() DMLERR_LOW_MEMORY" & vbNewLine

                Case DMLERR_MEMORY_ERROR
                    LastMsg = "TranslateError() DMLERR_MEMORY_ERROR" & vbNewLine

                Case DMLERR_NOTPROCESSED
                    LastMsg = "TranslateError() DMLERR_NOTPROCESSED" & vbNewLine

                Case DMLERR_NO_CONV_ESTABLISHED
                    LastMsg = "TranslateError() DMLERR_NO_CONV_ESTABLISHED" & vbNewLine

                Case DMLERR_POKEACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_POKEACKTIMEOUT" & vbNewLine

                Case DMLERR_POSTMSG_FAILED
                    LastMsg = "TranslateError() DMLERR_POSTMSG_FAILED" & vbNewLine

                Case DMLERR_REENTRANCY
                    LastMsg = "TranslateError() DMLERR_REENTRANCY" & vbNewLine

                Case DMLERR_SERVER_DIED
                    LastMsg = "TranslateError() DMLERR_SERVER_DIED" & vbNewLine

                Case DMLERR_SYS_ERROR
                    LastMsg = "TranslateError() DMLERR_SYS_ERROR" & vbNewLine

                Case DMLERR_UNADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_UNADVACKTIMEOUT" & vbNewLine

                Case DMLERR_UNFOUND_QUEUE_ID
                    LastMsg = "TranslateError() DMLERR_UNFOUND_QUEUE_ID" & vbNewLine

            End Select

            Return LastMsg

        Catch ex As Exception
            Log_Control.Write2Log("iDDE ReturnLastError Err : " & ex.Message, True, True)
            ' Returns "" on failure so callers that concatenate the result into log text still get
            ' a string.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Repeated calls are harmless: a non-zero g_lInstID means an instance already exists, so True
    ''' is returned without a second DdeInitialize.
    ''' </summary>
    Private Function DDE_Init() As Boolean
        Try
            'initialize DDEML call 0 means success
            If g_lInstID <> 0 Then
                Return True
            End If
            ' DdeInitialize returns 0 (DMLERR_NO_ERROR) on success; any other value is treated as
            ' failure.
            If DdeInitialize(g_lInstID, DCB, _
                   MF_POSTMSGS Or MF_SENDMSGS Or APPCMD_CLIENTONLY, 0) <> 0 Then
                LastMsg = "DDE_Init() initialize failure." & vbNewLine
                Log_Control.Write2Log("DDE_Init ERR : " & ReturnLastError, True, True)
                Return False
            End If
            LastMsg = "DDE_Init() initialize success." & vbNewLine
            Return True
        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_Init Err : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disconnects any open conversation first, then uninitializes; the result is CLng of a
    ''' Boolean, so success gives -1 and failure or an exception gives 0.
    ''' </summary>
    Private Function DDE_Uninit() As Long
        Try
            Dim lRet As Boolean = True

            If (g_hDDEConv <> Nothing) Then
                DDE_Disconnect()
            End If

            If (g_lInstID <> Nothing) Then
                lRet = DdeUninitialize(g_lInstID)
                DCB = Nothing
                If lRet Then
                    LastMsg = "DDE_Uninit() uninitialize success." & vbNewLine
                    g_lInstID = Nothing
                    ' String handles are released only after a successful DdeUninitialize; on
                    ' failure they stay in the fields.
                    DDE_FreeStringHandles()
                Else
                    LastMsg = "DDE_Uninit() uninitialize failure." & vbNewLine
                    Log_Control.Write2Log("DDE_Uninit ERR : " & ReturnLastError, True, True)
                End If
            End If

            Return CLng(lRet)

        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_Uninit Err : " & ex.Message, True, True)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Preconditions are an initialized instance, no open conversation and a non-empty service and
    ''' topic; each violation throws, and the Catch logs it and returns False.
    ''' </summary>
    Private Function DDE_Connect(ByVal Service As String, ByVal Topic As String) As Boolean
        Try
            If (g_lInstID = Nothing) Then
                Throw New InvalidCastException("The DDE Is Must Init Befure Connected")
            End If

            If g_hDDEConv <> Nothing Then
                Throw New InvalidCastException("The DDE Is Already Connect")
            End If

            If Service <> "" AndAlso Topic <> "" Then
                ' The handles created here stay in g_hService and g_hTopic for the conversation; a
                ' creation failure throws through to this method's Catch.
                DDE_CreateStringHandles(Service, Topic)
            Else : Throw New InvalidCastException("Servise Or Topic isNot set")
            End If
            ' IntPtr.Zero as the context asks DDEML for its default conversation context.
            g_hDDEConv = DdeConnect(g_lInstID, g_hService, g_hTopic, IntPtr.Zero)
            If (CInt(g_hDDEConv) <> 0) Then
                IsConnected = True
                LastMsg = "DDE_Connect() connection success." & vbNewLine
            Else
                IsConnected = False
                LastMsg = "DDE_Connect() connection failure." & vbNewLine
            End If
            Return IsConnected

        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_Connect Err : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True without calling DDEML when no conversation is open; on failure the handle is
    ''' kept so a later call can retry.
    ''' </summary>
    Private Function DDE_Disconnect() As Boolean

        Try
            Dim lRet As Boolean = True

            If (CInt(g_hDDEConv) <> 0) Then
                lRet = DdeDisconnect(g_hDDEConv)
                If lRet Then
                    LastMsg = "DDE_Disconnect() disconnect success." & vbNewLine
                    g_hDDEConv = Nothing
                Else
                    LastMsg = "DDE_Disconnect() disconnect failure." & vbNewLine
                    Log_Control.Write2Log("DDE_Disconnect ERR : " & ReturnLastError, True, True)
                End If
            End If

            Return lRet

        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_Disconnect Err : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The reply bytes are decoded with code page 1255, trimmed, and have every newline sequence
    ''' removed; for example "A" &amp; vbCrLf &amp; "B" &amp; vbCrLf becomes "AB", and an empty
    ''' reply gives "".
    ''' </summary>
    Friend Function DDE_Request(ByVal item As String) As String
        Try
            Return System.Text.Encoding.GetEncoding(1255).GetString(myRequest(item, CF_TEXT)).Trim.Replace(System.Environment.NewLine, "")
        Catch ex As Exception
            Log_Control.Write2Log("iDDE myRequest1 Err : " & ex.Message, True, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs one synchronous XTYP_REQUEST under the shared lock, with an item string handle created
    ''' and freed per call; an empty array means the server returned no data handle, and exceptions
    ''' are logged and rethrown.
    ''' </summary>
    Private Function myRequest(item As String, format As Integer) As [Byte]()
        Dim bReturn() As Byte = New Byte() {}
        Dim hTrans As IntPtr = Nothing
        Dim hItem As IntPtr
        Dim lRes As Integer
        Dim lsize As Integer
        SyncLock LockObj
            Try
                hItem = DdeCreateStringHandle(g_lInstID, item, CP_WINANSI)
                hTrans = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, format, XTYP_REQUEST, TimeOutGetData, lRes)
                ' The item handle is freed right after the transaction because the returned data
                ' handle does not depend on it.
                DdeFreeStringHandle(g_lInstID, hItem)

                If (hTrans = Nothing) Then
                    Return bReturn
                End If
            Catch ex As Exception
                Log_Control.Write2Log("iDDE myRequest1 Err : " & ex.Message, True, True)
                Throw ex
            End Try
            Try
                ' A size query: with a Nothing buffer DdeGetData returns the total byte count, for
                ' example 6, so ReDim bReturn(5) makes a 6-byte array; a size of 0 gives
                ' ReDim(-1), an empty array.
                lsize = DdeGetData(hTrans, Nothing, 0, 0)

                ReDim bReturn(lsize - 1)
                DdeGetData(hTrans, bReturn, bReturn.Length, 0)
                ' Data handles returned by a synchronous client transaction belong to the caller,
                ' so this one is freed once its bytes are copied.
                DdeFreeDataHandle(hTrans)

                Return bReturn
            Catch ex As Exception
                Log_Control.Write2Log("iDDE myRequest2 Err : " & ex.Message, True, True)
                Throw ex
            End Try
        End SyncLock
    End Function
    ''' <summary>
    ''' Both handles must be created; if either comes back zero the Service and Topic fields are
    ''' cleared and the exception is logged and rethrown to DDE_Connect, which logs it again and
    ''' returns False.
    ''' </summary>
    Private Sub DDE_CreateStringHandles(ByRef sTheService As String, ByRef sTheTopic As String)
        Try
            g_hService = DdeCreateStringHandle(g_lInstID, sTheService, CP_WINANSI)
            g_hTopic = DdeCreateStringHandle(g_lInstID, sTheTopic, CP_WINANSI)
            If g_hService = Nothing OrElse g_hTopic = Nothing Then
                ' something went wrong, return empty
                Service = ""
                Topic = ""
                Throw New Exception("Service or Topic Can't Set properly")
            End If
            Service = sTheService
            Topic = sTheTopic
        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_CreateStringHandles Err : " & ex.Message, True, True)
            Service = ""
            Topic = ""
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Frees whichever handles are set and then zeroes both fields, so a second call does no DDEML
    ''' work.
    ''' </summary>
    Private Sub DDE_FreeStringHandles()
        Try
            If g_hService <> Nothing Then
                DdeFreeStringHandle(g_lInstID, g_hService)
            End If

            If g_hTopic <> Nothing Then
                DdeFreeStringHandle(g_lInstID, g_hTopic)
            End If

            g_hService = Nothing
            g_hTopic = Nothing
        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_FreeStringHandles Err : " & ex.Message, True, True)
            Throw ex
        End Try
    End Sub
#End Region

#Region "Advise  "
    ''' <summary>
    ''' Rejects items already subscribed, then starts a hot link, or a link without data when
    ''' OnlyRead is True; with no open conversation no transaction runs, hReturn stays zero and
    ''' False is returned without recording the item.
    ''' </summary>
    Friend Function DDE_StartAdvise(ByVal Item As String, Optional ByVal OnlyRead As Boolean = False) As Boolean
        'HotLink
        Try
            If Hot_Advise_Items.ContainsKey(Item) Then
                Throw New Exception("This Items Is Already Advise")
            End If

            Dim hItem As IntPtr
            Dim hReturn As IntPtr
            Dim lRes As Integer
            hItem = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If hItem = Nothing Then
                Throw New Exception("DDE_StartAdvise Holder_Item Failed")
            End If
            If (CInt(g_hDDEConv) <> 0) Then
                If OnlyRead Then
                    hReturn = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, CF_TEXT, XTYP_ADVSTART Or XTYPF_NODATA, TimeOutAdvice, lRes)
                Else
                    hReturn = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, CF_TEXT, XTYP_ADVSTART, TimeOutAdvice, lRes)
                End If
                If (CInt(hReturn) <> 0) Then
                    LastMsg = "DDE_StartAdvise() advise start success." & vbNewLine
                    ' The item is recorded only on success, so DDE_StopAdvise, which needs the
                    ' item in the dictionary, never tries to stop a link that was not started.
                    Hot_Advise_Items.Add(Item, True)
                Else
                    LastMsg = "DDE_StartAdvise() advise start failure." & vbNewLine
                End If
            End If

            ' The item handle is freed whether or not the link started, since DDEML does not need
            ' it after the transaction.
            If hItem <> Nothing Then
                DdeFreeStringHandle(g_lInstID, hItem)
            End If

            Return CInt(hReturn) <> 0
        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_StartAdvise Exp : " & ex.Message & " Item : " & Item, True, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Keys are item names exactly as passed in, compared case-sensitively by the default string
    ''' comparer, so "X" and "x" are separate subscriptions; the Boolean value is always True.
    ''' </summary>
    Private Hot_Advise_Items As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Counts failed stop attempts up to 20; DDE_StopAdvise's Catch uses it to shorten
    ''' TimeOutAdvice once.
    ''' </summary>
    Private StopAdviseErrorCount As Integer = 0
    ''' <summary>
    ''' An item that is not recorded returns False at once without touching the error count; a
    ''' successful XTYP_ADVSTOP removes the item, and a failed one throws the last DDEML error into
    ''' the Catch.
    ''' </summary>
    Friend Function DDE_StopAdvise(ByVal Item As String) As Boolean
        'StopHotLink

        Try
            If Not Hot_Advise_Items.ContainsKey(Item) Then
                Return False

            End If

            Dim hReturn As IntPtr
            Dim lRes As Integer
            Dim hItem As IntPtr = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If hItem = Nothing Then
                StopAdviseErrorCount += 1
                Throw New Exception("DDE_StopAdvise Holder_Item Failed")
            End If

            If (CInt(g_hDDEConv) <> 0) Then
                hReturn = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, CF_TEXT, XTYP_ADVSTOP, TimeOutAdvice, lRes)
                If (CInt(hReturn) <> 0) Then
                    Hot_Advise_Items.Remove(Item)
                    LastMsg = "DDE_StopAdvise() advise stop success." & vbNewLine
                Else
                    LastMsg = "DDE_StopAdvise() advise stop failure." & vbNewLine
                    ' The handle is freed here because the throw on the next line skips the free
                    ' below.
                    DdeFreeStringHandle(g_lInstID, hItem)
                    Throw New Exception(ReturnLastError)
                End If
            End If

            If hItem <> Nothing Then
                DdeFreeStringHandle(g_lInstID, hItem)
            End If

            Return CInt(hReturn) <> 0
        Catch ex As Exception
            ' Each failure raises the count by one until it reaches 20; the next failure finds 20,
            ' sets TimeOutAdvice to 2 ms and parks the count at 21, after which neither branch
            ' runs, so the shorter timeout stays for the life of the object.
            If StopAdviseErrorCount = 20 Then
                TimeOutAdvice = 2
                StopAdviseErrorCount = 21
            ElseIf StopAdviseErrorCount < 20 Then
                StopAdviseErrorCount += 1
            End If
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The keys are copied into an array first because DDE_StopAdvise removes entries, and changing
    ''' a Dictionary while enumerating it throws; with no items the array is empty and the loop does
    ''' not run.
    ''' </summary>
    Friend Function DDE_StopAllAdvises() As Boolean
        Dim Items(Hot_Advise_Items.Keys.Count - 1) As String
        Hot_Advise_Items.Keys.CopyTo(Items, 0)
        For p As Integer = 0 To Items.Length - 1
            DDE_StopAdvise(Items(p))
        Next
        ' Returns True whatever the individual stops returned; items whose stop failed remain in
        ' Hot_Advise_Items.
        Return True
    End Function
#End Region

#Region "Pause Resume "
    ''' <summary>
    ''' Asks DDEML to stop delivering callbacks for this conversation; unlike most methods here it
    ''' rethrows after logging, so callers must handle exceptions.
    ''' </summary>
    Friend Function DDE_Pause() As Boolean
        Try
            If (g_lInstID = Nothing) Then
                Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Pause")
            End If

            If (g_hDDEConv = Nothing) Then
                Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Pause")
            End If

            Dim Res As Boolean = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_DISABLE)
            If (Res) Then
                IsPaused = True
            End If
            Return Res
        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_Pause ERR : " & ex.Message, True, True)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Re-enables callback delivery for the conversation with the same preconditions and rethrow
    ''' behaviour as DDE_Pause.
    ''' </summary>
    Friend Function DDE_Resume() As Boolean
        Try
            If (g_lInstID = Nothing) Then
                Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Resume")
            End If

            If (g_hDDEConv = Nothing) Then
                Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Resume")
            End If

            Dim Res As Boolean = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_ENABLEALL)
            If (Res) Then
                IsPaused = False
            End If
            Return Res
        Catch ex As Exception
            Log_Control.Write2Log("iDDE DDE_Resume ERR : " & ex.Message, True, True)
            Throw ex
        End Try
    End Function
#End Region

#Region "Callback  "
    ''' <summary>
    ''' Holds the item name and value of the last raised Advise, joined; for example "A" and "1"
    ''' store "A1", so an identical next notice is skipped, while "A1", "B2", "A1" in sequence all
    ''' raise.
    ''' </summary>
    Private LastDDECallItem As String

    ''' <summary>
    ''' Called by DDEML for each transaction on this instance; only XTYP_ADVDATA, XTYP_ADVSTOP and
    ''' XTYP_DISCONNECT do work, and if an exception escapes the Select, the Catch logs it and the
    ''' function returns the default IntPtr.Zero.
    ''' </summary>
    Private Function DDECallback(ByVal uType As Integer, ByVal uFmt As Integer, _
   ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hData As IntPtr, _
   ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr

        Try
            Select Case uType
                Case XTYP_ADVDATA
                    If IsHot Then
                        ' Advise handlers run while the shared lock is held; SyncLock is reentrant
                        ' on the same thread, so a handler that calls DDE_Request on this thread
                        ' still enters myRequest.
                        SyncLock LockObj


                            Dim bValueBuffer As String
                            Dim bItemBuffer As String

                            Try
                                ' The item name read from hsz2 is limited by this 255-character
                                ' capacity.
                                Dim sb As New System.Text.StringBuilder(255)

                                DdeQueryString(g_lInstID, hsz2, sb, sb.Capacity, CP_WINANSI)
                                bItemBuffer = sb.ToString()
                                Dim pdata() As Byte
                                ' Same size-then-copy pattern as myRequest; the data handle is not
                                ' freed here because handles passed into a DDEML callback stay
                                ' owned by DDEML.
                                ReDim pdata(DdeGetData(hData, Nothing, 0, 0) - 1)
                                DdeGetData(hData, pdata, pdata.Length, 0)
                                ' Values are decoded with code page 1255, as in DDE_Request.
                                bValueBuffer = System.Text.Encoding.GetEncoding(1255).GetString(pdata)
                                pdata = Nothing
                                If LastDDECallItem <> bItemBuffer & bValueBuffer Then

                                    LastDDECallItem = bItemBuffer & bValueBuffer
                                    RaiseEvent Advise(bItemBuffer, bValueBuffer)
                                End If
                            Catch ex As Exception
                                Log_Control.Write2Log("DDECallback XTYP_ADVDATA Err : " & ex.Message & " | Place : " & ex.StackTrace, True, True)
                            End Try
                        End SyncLock
                    End If
                    ' The acknowledgement is sent even when IsHot is False or decoding failed, so
                    ' the server always sees the notice as accepted.
                    Return New IntPtr(DDE_FACK)
                Case XTYP_ADVSTOP
                    ' Pumps pending window messages on the current thread before the callback
                    ' returns zero.
                    Application.DoEvents()

                Case XTYP_DISCONNECT
                    ' Only the event is raised; g_hDDEConv and IsConnected are left as they were.
                    RaiseEvent Disconnected()

                ' The listed cases do nothing and fall through to return zero, the same as any
                ' unlisted transaction type.
                Case XTYP_ERROR
                Case XTYP_ADVSTART
                Case XTYP_SHIFT
                Case XTYP_REQUEST
                Case XTYP_WILDCONNECT
                Case XTYP_EXECUTE
                Case XTYP_CONNECT
                Case XTYP_POKE
                Case XTYP_MONITOR
                Case XTYP_MASK
                Case XTYP_XACT_COMPLETE
                Case XTYP_REGISTER
                Case XTYP_UNREGISTER
                Case XTYP_CONNECT_CONFIRM

            End Select
            Return IntPtr.Zero
        Catch ex As Exception
            Log_Control.Write2Log("iDde DDECallback Err : " & ex.Message, True, True)
        End Try
    End Function
#End Region

End Class
