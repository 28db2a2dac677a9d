''' <summary>
''' Asks a license server for a token, a borrow, a return or server information, and reports the
''' outcome to the caller as an OutputDataFromServer. A failure is signalled by an empty ServerID
''' and a message. An address of the form digits-and-dots:port is reached over a Chilkat TCP socket
''' with a pipe-separated protocol. Any other address is treated as a web page: the request goes
''' into a query string loaded through a WebBrowser control, and the reply is read from the page
''' text. Every request identifies the machine by LicenseVersion.sGUIDForServer. BuildAndWriteGUID
''' creates that ID, the registry persists it, and GetDataFromServer reloads and checks it. Most
''' requests also carry a fresh 24-letter challenge from GetRandom24, and a reply is accepted only
''' when the server echoes KeyLockGetTheCode of that challenge.
''' </summary>
Friend Class ConnectServer
    ''' <summary>
    ''' Request filled in by the caller. ServerAddress chooses between the socket path and the web
    ''' path. BorrowUpTo is sent only with borrow requests; the other requests send a fixed 50000 on
    ''' the socket path or no such field on the web path.
    ''' </summary>
    Friend Structure InputDataToServer
        Dim GetWhatFromServer As WhichInfoFromServer
        Dim ServerAddress As String
        Dim ComputerIdentifier As String
        Dim UserName As String
        Dim UserTelephone As String
        Dim UserEmail As String
        Dim UserLogin As String
        Dim BorrowUpTo As Integer
    End Structure

    ''' <summary>
    ''' Result handed back to the caller. An empty ServerID together with MessageToPost means
    ''' failure. GotNoResponse is True only when the server could not be reached, did not accept the
    ''' request, or sent nothing back.
    ''' </summary>
    Friend Structure OutputDataFromServer
        Dim ServerID As String
        Dim CodeWith28Chars As String
        Dim MessageToPost As String
        Dim Frequency As Integer
        Dim GotNoResponse As Boolean
        Dim MaxTokenToBorrow As Integer
        Dim MaxDaysToBorrow As Integer
        Dim MaxTokens As Integer
        Dim DateTimeUTCServerOA As Double
    End Structure

    ''' <summary>
    ''' Holds one socket reply, split by position: field 0 is the status, field 1 is the ID or a
    ''' message text, field 2 is the 28-character code, and field 10 is the challenge answer.
    ''' </summary>
    Private Structure ReturnedDataFromServer
        Dim Status As String
        Dim Identifier12OrMessage As String
        Dim Code28 As String
        Dim Frequency As Integer
        Dim MaxTokenToBorrow As Integer
        Dim MaxDaysToBorrow As Integer
        Dim MaxTokens As Integer
        Dim DateTimeUTCServerOA As Double
        Dim DecryptedString As String
    End Structure

    ''' <summary>
    ''' Only GetInformation, GiveMeAToken, BorrowAToken, ReleaseMyToken and ReturnMyToken build a
    ''' request. On the socket path any other value sends nothing and comes back as no response; on
    ''' the web path it returns the default result with an empty ServerID.
    ''' </summary>
    Public Enum WhichInfoFromServer
        CheckIfServiceIsRunning = 1
        TestByReturningMessage = 2
        GiveMeAToken = 3
        GiveMeAWebToken = 4
        ReleaseMyToken = 5
        BorrowAToken = 6
        ReturnMyToken = 7
        TellMeWhoIsConnected = 8
        GetInformation = 9
        ReportUsage = 10
    End Enum

    ''' <summary>
    ''' Created fresh for each QueryWebPage call and disposed when it ends; DocumentCompleted fills
    ''' DocumentResult from it.
    ''' </summary>
    Private WithEvents WB As Windows.Forms.WebBrowser = Nothing
    ''' <summary>
    ''' While this stays empty, QueryWebPage keeps waiting. Only WB_DocumentCompleted sets it, to
    ''' the body text of the page.
    ''' </summary>
    Private DocumentResult As String = ""
    ''' <summary>
    ''' Interval is set to the caller's timeout before each web query. Its first tick raises
    ''' TimeOutReached, which ends the wait loop.
    ''' </summary>
    Private WithEvents TimeOutForWeb As New System.Windows.Forms.Timer
    Private TimeOutReached As Boolean = False
    ' Read page code https://www.codeproject.com/Articles/4341/Webpage-into-String-using-WebBrowser-control

    Private Sub WB_DocumentCompleted(sender As Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WB.DocumentCompleted
        Dim TheReadString As String

        ' DocumentCompleted can fire while parts of the page are still loading, so the text is
        ' read only once the control is idle.
        If WB.IsBusy = True Or WB.ReadyState = Windows.Forms.WebBrowserReadyState.Loading Then
        Else
            ' Only the visible body text is kept, because the server reply is plain text. An empty
            ' body leaves DocumentResult empty, so the wait goes on until the timer fires.
            TheReadString = WB.Document.Body.InnerText
            DocumentResult = TheReadString
        End If
    End Sub

    Private Sub TimeOutForWeb_Tick(sender As Object, e As System.EventArgs) Handles _
TimeOutForWeb.Tick
        ' Flag read by the QueryWebPage loop; the timer keeps running until QueryWebPage disables
        ' it.
        TimeOutReached = True
    End Sub

    ''' <summary>
    ''' Cuts off the query string so that error messages show only the address and not the guid,
    ''' name, telephone, email or challenge parameters. For example, "server/page?guid=X&amp;name=Y"
    ''' becomes "server/page".
    ''' </summary>
    Private Function GetSimpleURL(URL As String) As String
        If InStr(URL, "?") > 0 Then
            URL = Left(URL, InStr(URL, "?") - 1)
        End If

        Return URL
    End Function
        
    ''' <summary>
    ''' Builds the 24-character machine ID: the 12-character hardware identifier followed by 12
    ''' random hex digits, with the positions shuffled in a fixed order. The result is also stored
    ''' in the registry. GetDataFromServer applies the inverse shuffle and checks that the first 12
    ''' characters still match the hardware.
    ''' </summary>
    Friend Function BuildAndWriteGUID(UIHardware As String) As String
        Dim TheGUID As String, IndexRandom As Integer, CarCur As String

        TheGUID = ""
        ' Ten GUID strings give far more than the 12 hex digits needed; the first GUID alone
        ' supplies 32.
        For IndexRandom = 0 To 9
            TheGUID = TheGUID & Guid.NewGuid.ToString
        Next

        BuildAndWriteGUID = ""
        ' GUID text holds lowercase hex digits and dashes. Dashes fail the hex test and are
        ' skipped, so only upper-cased digits are collected until 12 have been gathered.
        For IndexRandom = 1 To Len(TheGUID)
            CarCur = Mid(TheGUID, IndexRandom, 1).ToUpper
            Select Case CarCur
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"
                    BuildAndWriteGUID = BuildAndWriteGUID & Mid(TheGUID, IndexRandom, 1).ToUpper
                    If Len(BuildAndWriteGUID) = 12 Then
                        Exit For
                    End If
            End Select
        Next
        ' When the caller passes a 12-character hardware ID, as GetDataFromServer ensures, this
        ' string is exactly 24 characters: hardware first, random part second.
        BuildAndWriteGUID = UIHardware & BuildAndWriteGUID

        ' Output slot n takes the character at the listed 1-based position. For example, slot 0
        ' takes position 24, from the random part, and slot 7 takes position 1, the first hardware
        ' character. The mapping in GetDataFromServer must remain its exact inverse.
        Dim TheString(23), TheNewString As String
        TheString(0) = Mid(BuildAndWriteGUID, 24, 1)
        TheString(1) = Mid(BuildAndWriteGUID, 6, 1)
        TheString(2) = Mid(BuildAndWriteGUID, 14, 1)
        TheString(3) = Mid(BuildAndWriteGUID, 19, 1)
        TheString(4) = Mid(BuildAndWriteGUID, 23, 1)
        TheString(5) = Mid(BuildAndWriteGUID, 7, 1)
        TheString(6) = Mid(BuildAndWriteGUID, 18, 1)
        TheString(7) = Mid(BuildAndWriteGUID, 1, 1)
        TheString(8) = Mid(BuildAndWriteGUID, 11, 1)
        TheString(9) = Mid(BuildAndWriteGUID, 10, 1)
        TheString(10) = Mid(BuildAndWriteGUID, 15, 1)
        TheString(11) = Mid(BuildAndWriteGUID, 22, 1)
        TheString(12) = Mid(BuildAndWriteGUID, 2, 1)
        TheString(13) = Mid(BuildAndWriteGUID, 9, 1)
        TheString(14) = Mid(BuildAndWriteGUID, 20, 1)
        TheString(15) = Mid(BuildAndWriteGUID, 8, 1)
        TheString(16) = Mid(BuildAndWriteGUID, 16, 1)
        TheString(17) = Mid(BuildAndWriteGUID, 3, 1)
        TheString(18) = Mid(BuildAndWriteGUID, 12, 1)
        TheString(19) = Mid(BuildAndWriteGUID, 17, 1)
        TheString(20) = Mid(BuildAndWriteGUID, 4, 1)
        TheString(21) = Mid(BuildAndWriteGUID, 21, 1)
        TheString(22) = Mid(BuildAndWriteGUID, 13, 1)
        TheString(23) = Mid(BuildAndWriteGUID, 5, 1)
        TheNewString = ""
        For IndexRandom = 0 To 23
            TheNewString = TheNewString & TheString(IndexRandom)
        Next
        BuildAndWriteGUID = TheNewString
        ' The registry value carries an "ID" suffix, so it is 26 characters long;
        ' GetDataFromServer recognises that length and keeps only the first 24.
        CommonUtility.AccessRegistry.WriteAKey("UserIDForServer", BuildAndWriteGUID & "ID", CommonUtility.AccessRegistry.DataType.IsString)
    End Function

    ''' <summary>
    ''' Makes sure a valid machine ID is loaded, picks the transport from the address, sends the
    ''' request, and turns the reply into an OutputDataFromServer. Connection is ByRef so that an
    ''' open socket can be reused on the next call. It is set to Nothing when a connect attempt
    ''' fails. TimeOut is in milliseconds.
    ''' </summary>
    Friend Function GetDataFromServer(DataIn As InputDataToServer, ByRef Connection As Chilkat.Socket, _
Optional TimeOut As Integer = 5000) As OutputDataFromServer
        'WhatToGet : CheckIfServiceIsRunning ; TestByReturningMessage  ; GiveMeAToken
        'DataRec & Identifier12OrMessage 
        '              CheckIfServiceIsRunning ; Identifier12 ; Code28 
        '              TestByReturningMessage ; Message  
        '              GiveMeAToken  ; ERROR/OK              
        '           BorrowAToken               OK/NOTALLOWED    
        'I should spread each element of Identifier12OrMessage ; Code28 respectively in two variables
        'DataRec & Identifier12OrMessage  & Code28
        'CheckIfServiceIsRunning & ServerID & ServerCode28
        'TestByReturningMessage & Message & ""
        'GiveMeAToken & Identifier12 & Code28
        Dim DataOut As OutputDataFromServer
        ' Everything below assumes a 12-character hardware ID, both for building the machine ID
        ' and for comparing against it; any other length stops here.
        Dim UIHardware As String = LicenseVersion.GetUniqueIdentifierToHardware

        If Len(UIHardware) <> 12 Then
            DataOut.ServerID = ""
            DataOut.MessageToPost = My.Resources.CannotIdentifyHardware

            Return DataOut
        End If

        Try
            DataOut.ServerID = ""
            DataOut.GotNoResponse = False

            Dim Exist As Boolean = False, TempUserIDForServer As Object = Nothing
            ' The registry is read only when no 24-character ID is already held in memory, so
            ' later calls reuse the checked value.
            If Len(LicenseVersion.sGUIDForServer) <> 24 Then
                TempUserIDForServer = Nothing
                TempUserIDForServer = CommonUtility.AccessRegistry.ReadAKey("UserIDForServer")
                If Not IsNothing(TempUserIDForServer) Then
                    LicenseVersion.sGUIDForServer = TempUserIDForServer   ' I keep the '&
                End If
                ' A 24-character ID while running on a borrowed token is accepted as is: Exist
                ' becomes True and the hardware comparison below is skipped.
                If LicenseVersion.LoggedOnABorrowedToken = True AndAlso Len(LicenseVersion.sGUIDForServer) = 24 Then
                    Exist = True
                End If
                If Exist = False Then
                    ' A 26-character value is the stored ID plus its "ID" suffix and is cut back
                    ' to 24. Any other length, including a missing key, produces and stores a new
                    ' ID.
                    If Len(LicenseVersion.sGUIDForServer) <> 26 Then
                        LicenseVersion.sGUIDForServer = BuildAndWriteGUID(UIHardware)
                    Else
                        LicenseVersion.sGUIDForServer = Left(LicenseVersion.sGUIDForServer, 24)
                    End If
                End If
            End If
            If Exist = False Then
                If Len(LicenseVersion.sGUIDForServer) <> 24 Then
                    DataOut.ServerID = ""
                    DataOut.MessageToPost = My.Resources.CannotIdentifyHardware
                    Return DataOut
                End If
                ' Reverses the shuffle in BuildAndWriteGUID. Stored character k goes back to the
                ' slot it came from; for example, stored character 8 was original position 1, so
                ' it lands in TheString(0). The first 12 characters of TheNewString are then the
                ' hardware part again.
                Dim TheString(23), TheNewString As String
                TheString(23) = Mid(LicenseVersion.sGUIDForServer, 1, 1)
                TheString(5) = Mid(LicenseVersion.sGUIDForServer, 2, 1)
                TheString(13) = Mid(LicenseVersion.sGUIDForServer, 3, 1)
                TheString(18) = Mid(LicenseVersion.sGUIDForServer, 4, 1)
                TheString(22) = Mid(LicenseVersion.sGUIDForServer, 5, 1)
                TheString(6) = Mid(LicenseVersion.sGUIDForServer, 6, 1)
                TheString(17) = Mid(LicenseVersion.sGUIDForServer, 7, 1)
                TheString(0) = Mid(LicenseVersion.sGUIDForServer, 8, 1)
                TheString(10) = Mid(LicenseVersion.sGUIDForServer, 9, 1)
                TheString(9) = Mid(LicenseVersion.sGUIDForServer, 10, 1)
                TheString(14) = Mid(LicenseVersion.sGUIDForServer, 11, 1)
                TheString(21) = Mid(LicenseVersion.sGUIDForServer, 12, 1)
                TheString(1) = Mid(LicenseVersion.sGUIDForServer, 13, 1)
                TheString(8) = Mid(LicenseVersion.sGUIDForServer, 14, 1)
                TheString(19) = Mid(LicenseVersion.sGUIDForServer, 15, 1)
                TheString(7) = Mid(LicenseVersion.sGUIDForServer, 16, 1)
                TheString(15) = Mid(LicenseVersion.sGUIDForServer, 17, 1)
                TheString(2) = Mid(LicenseVersion.sGUIDForServer, 18, 1)
                TheString(11) = Mid(LicenseVersion.sGUIDForServer, 19, 1)
                TheString(16) = Mid(LicenseVersion.sGUIDForServer, 20, 1)
                TheString(3) = Mid(LicenseVersion.sGUIDForServer, 21, 1)
                TheString(20) = Mid(LicenseVersion.sGUIDForServer, 22, 1)
                TheString(12) = Mid(LicenseVersion.sGUIDForServer, 23, 1)
                TheString(4) = Mid(LicenseVersion.sGUIDForServer, 24, 1)
                TheNewString = ""
                For IndexRandom As Integer = 0 To 23
                    TheNewString = TheNewString & TheString(IndexRandom)
                Next
                ' If the ID was created on other hardware, a new one is built and stored. The
                ' server will then see a different GUID for this machine.
                If Left(TheNewString, 12) <> UIHardware Then
                    LicenseVersion.sGUIDForServer = BuildAndWriteGUID(UIHardware)
                End If
            End If

            Dim SeparateServAddrPlusPort As Boolean = False, ServAddr As String = "", ServPort As String = "", ServPortJustNumber As Boolean = False

            If Not DataIn.ServerAddress.Contains("/") Then
                Dim NbrPoint As Integer = 0
                For IndexRandom As Integer = 1 To Len(DataIn.ServerAddress)
                    If Mid(DataIn.ServerAddress, IndexRandom, 1) = ":" Then
                        NbrPoint += 1
                    End If
                Next
                If NbrPoint = 1 AndAlso Len(DataIn.ServerAddress) > 12 Then
                    ServPortJustNumber = True
                    For IndexRandom As Integer = 1 To Len(DataIn.ServerAddress)
                        Dim TheOneCurrent As String = Mid(DataIn.ServerAddress, IndexRandom, 1)
                        If (TheOneCurrent < "0" OrElse TheOneCurrent > "9") _
AndAlso TheOneCurrent <> "." AndAlso TheOneCurrent <> ":" Then
                            ServPortJustNumber = False
                            Exit For
                        End If
                    Next
                End If
            End If
            If ServPortJustNumber = True Then
                SeparateServAddrPlusPort = True
                ' Splits at the single colon; the port part is later converted with CInt when
                ' connecting.
                ServAddr = Left(DataIn.ServerAddress, InStr(DataIn.ServerAddress, ":") - 1).Trim
                ServPort = Mid(DataIn.ServerAddress, InStr(DataIn.ServerAddress, ":") + 1).Trim
            Else
                SeparateServAddrPlusPort = False
                ServAddr = DataIn.ServerAddress.Trim
                ServPort = ""
            End If

            Dim sEncrypt As String
            ' A fresh 24-letter challenge for each call. On success the server must return
            ' KeyLockGetTheCode of this value, which is compared below.
            sEncrypt = GetRandom24()    'This is a random number I use to encrypt and hide my code results 
            ' at least in ASCII format in response result string

            If SeparateServAddrPlusPort = True Then    'it's a server having server address plus port

                ' The socket is created lazily. Because Connection is ByRef, the caller keeps it,
                ' and an already connected socket is reused without reconnecting.
                If IsNothing(Connection) Then
                    Connection = New Chilkat.Socket
                    Connection.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
                End If
                Dim ignored As Boolean, TheMilliSeconds As Long = TimeOut

                If Not IsNothing(Connection) Then
                    If Connection.IsConnected = False Then
                        Try
                            ' Connect failures and exceptions both end with ignored = False, so
                            ' they are handled the same way below.
                            ignored = Connection.Connect(ServAddr, CInt(ServPort), False, TheMilliSeconds)
                        Catch
                            ignored = False
                        End Try

                        ' On a failed connect the socket is closed if needed and set to Nothing,
                        ' so the next call starts with a new object.
                        If ignored = False Then
                            DataOut.MessageToPost = String.Format(My.Resources.GotNoResponseFromServer, GetSimpleURL(DataIn.ServerAddress))
                            DataOut.ServerID = ""
                            DataOut.GotNoResponse = True
                            If Connection.IsConnected Then
                                Connection.Close(2000)    'Close the connection if it was already connected
                            End If
                            Connection = Nothing
                            Return DataOut
                        End If
                    End If
                End If

                ' Read and send idle limits reuse the same timeout, so a server that accepts the
                ' connection but goes silent is also bounded.
                Connection.MaxReadIdleMs = TimeOut
                Connection.MaxSendIdleMs = TimeOut
                ignored = False        ' At this point I use it like ConnectionSuccess

                Dim SendString As String

                SendString = ""
                ' Fields are separated by "|": machine ID, command text, login, a number
                ' (BorrowUpTo for borrowing, otherwise 50000), name, telephone, email and the
                ' challenge. GetInformation sends an empty first field and no challenge.
                Select Case DataIn.GetWhatFromServer
                    Case WhichInfoFromServer.GetInformation
                        SendString = "|" & "Get information" & "|" & DataIn.UserLogin & _
"|50000|" & DataIn.UserName & "|" & DataIn.UserTelephone & "|" & DataIn.UserEmail
                        ignored = Connection.SendString(SendString)
                    Case WhichInfoFromServer.GiveMeAToken
                        SendString = LicenseVersion.sGUIDForServer & "|" & "Give me a token" & "|" & DataIn.UserLogin & _
"|50000|" & DataIn.UserName & "|" & DataIn.UserTelephone & "|" & DataIn.UserEmail & "|" & sEncrypt
                        ignored = Connection.SendString(SendString)
                    Case WhichInfoFromServer.BorrowAToken
                        SendString = LicenseVersion.sGUIDForServer & "|" & "Borrow a token" & "|" & DataIn.UserLogin & _
"|" & DataIn.BorrowUpTo & "|" & DataIn.UserName & "|" & DataIn.UserTelephone & "|" & DataIn.UserEmail & "|" & sEncrypt
                        ignored = Connection.SendString(SendString)
                    Case WhichInfoFromServer.ReleaseMyToken
                        SendString = LicenseVersion.sGUIDForServer & "|" & "Release my token" & "|" & DataIn.UserLogin & _
"|50000|" & DataIn.UserName & "|" & DataIn.UserTelephone & "|" & DataIn.UserEmail & "|" & sEncrypt
                        ignored = Connection.SendString(SendString)
                    Case WhichInfoFromServer.ReturnMyToken
                        SendString = LicenseVersion.sGUIDForServer & "|" & "Return my token" & "|" & DataIn.UserLogin & _
"|50000|" & DataIn.UserName & "|" & DataIn.UserTelephone & "|" & DataIn.UserEmail & "|" & sEncrypt
                        ignored = Connection.SendString(SendString)
                End Select

                ' Also reached for request kinds with no case above: nothing was sent and ignored
                ' is still False, so the result is reported as no response.
                If ignored = False Then
                    DataOut.MessageToPost = String.Format(My.Resources.GotNoResponseFromServer2, GetSimpleURL(DataIn.ServerAddress))
                    DataOut.GotNoResponse = True
                    Return DataOut
                End If

                Connection.StringCharset = "windows-1255"
                ' An empty reply from the server is reported as no response, with its own resource
                ' message.
                Dim PreviousReturnString As String = Connection.ReceiveString()
                If PreviousReturnString = vbNullString Then
                    DataOut.MessageToPost = String.Format(My.Resources.GotNoResponseFromServer3, GetSimpleURL(DataIn.ServerAddress))
                    DataOut.GotNoResponse = True
                    DataOut.ServerID = ""
                    Return DataOut
                End If

                ' Everything up to and including the third "!" is dropped. If fewer than three "!"
                ' are present, the reply is used unchanged.
                Dim FoundCount As Integer = 0
                For IndexRandom As Integer = 1 To Len(PreviousReturnString)
                    If Mid(PreviousReturnString, IndexRandom, 1) = "!" Then
                        FoundCount += 1
                        If FoundCount = 3 Then
                            PreviousReturnString = Mid(PreviousReturnString, IndexRandom + 1)
                            Exit For
                        End If
                    End If
                Next

                ' Field 0 is taken as the status for every request kind; a reply with no "|"
                ' yields a single field.
                Dim TheReturnString() As String = Split(PreviousReturnString, "|")
                Dim DataReceptac As ReturnedDataFromServer

                If UBound(TheReturnString, 1) >= 0 Then DataReceptac.Status = TheReturnString(0)

                Select Case DataIn.GetWhatFromServer
                    ' These kinds fall through to the final Return with ServerID still empty.
                    Case WhichInfoFromServer.TestByReturningMessage
                    Case WhichInfoFromServer.ReportUsage
                    Case WhichInfoFromServer.GetInformation
                        Try
                            ' Fields are read only when present, so a short reply leaves later
                            ' values at zero. A non-numeric count makes CInt throw, and the Catch
                            ' below turns that into the message.
                            If UBound(TheReturnString, 1) >= 1 Then DataReceptac.Identifier12OrMessage = TheReturnString(1)
                            If UBound(TheReturnString, 1) >= 2 Then DataReceptac.Code28 = TheReturnString(2)
                            If UBound(TheReturnString, 1) >= 3 Then DataReceptac.Frequency = CInt(TheReturnString(3))
                            If UBound(TheReturnString, 1) >= 4 Then DataReceptac.MaxTokenToBorrow = CInt(TheReturnString(4))
                            If UBound(TheReturnString, 1) >= 5 Then DataReceptac.MaxDaysToBorrow = CInt(TheReturnString(5))
                            If UBound(TheReturnString, 1) >= 6 Then DataReceptac.MaxTokens = CInt(TheReturnString(6))
                            If UBound(TheReturnString, 1) >= 7 Then
                                If TheReturnString(7) <> "" Then
                                    ' Only the first "." and the first "," are replaced with the
                                    ' current culture's decimal separator, so that CDbl reads the
                                    ' server number in any locale. For example, "43831.5" becomes
                                    ' "43831,5" under a culture that uses a comma.
                                    If InStr(TheReturnString(7), ".") > 0 Then
                                        Mid(TheReturnString(7), InStr(TheReturnString(7), "."), 1) = My.Application.Culture.NumberFormat.NumberDecimalSeparator
                                    End If
                                    If InStr(TheReturnString(7), ",") > 0 Then
                                        Mid(TheReturnString(7), InStr(TheReturnString(7), ","), 1) = My.Application.Culture.NumberFormat.NumberDecimalSeparator
                                    End If
                                End If
                                DataReceptac.DateTimeUTCServerOA = CDbl(TheReturnString(7))
                            End If
                            DataOut.ServerID = DataReceptac.Identifier12OrMessage
                            DataOut.CodeWith28Chars = DataReceptac.Code28
                            DataOut.Frequency = DataReceptac.Frequency
                            DataOut.MaxTokenToBorrow = DataReceptac.MaxTokenToBorrow
                            DataOut.MaxDaysToBorrow = DataReceptac.MaxDaysToBorrow
                            DataOut.MaxTokens = DataReceptac.MaxTokens
                            DataOut.DateTimeUTCServerOA = DataReceptac.DateTimeUTCServerOA
                            Return DataOut
                        Catch ex As Exception
                            DataOut.ServerID = ""
                            DataOut.MessageToPost = ex.Message
                            Return DataOut
                        End Try
                    Case WhichInfoFromServer.GiveMeAToken
                        ' A reply with 8 to 10 fields (UBound 7 to 9) is rejected as coming from
                        ' an obsolete server, because the challenge answer expected at field 10
                        ' cannot be present.
                        If UBound(TheReturnString, 1) > 6 And UBound(TheReturnString, 1) < 10 Then
                            DataOut.ServerID = ""
                            DataOut.MessageToPost = My.Resources.ObsoleteServer
                            Return DataOut
                        End If

                        Try
                            If UBound(TheReturnString, 1) >= 0 Then DataReceptac.Status = TheReturnString(0)
                            If UBound(TheReturnString, 1) >= 1 Then DataReceptac.Identifier12OrMessage = TheReturnString(1)
                            If UBound(TheReturnString, 1) >= 2 Then DataReceptac.Code28 = TheReturnString(2)
                            ' The string is converted to Integer implicitly; a non-numeric value
                            ' throws and is reported through the Catch.
                            If UBound(TheReturnString, 1) >= 3 Then DataReceptac.Frequency = TheReturnString(3)
                            If UBound(TheReturnString, 1) >= 7 Then
                                If TheReturnString(7) <> "" Then
                                    If InStr(TheReturnString(7), ".") > 0 Then
                                        Mid(TheReturnString(7), InStr(TheReturnString(7), "."), 1) = My.Application.Culture.NumberFormat.NumberDecimalSeparator
                                    End If
                                    If InStr(TheReturnString(7), ",") > 0 Then
                                        Mid(TheReturnString(7), InStr(TheReturnString(7), ","), 1) = My.Application.Culture.NumberFormat.NumberDecimalSeparator
                                    End If
                                End If
                                DataReceptac.DateTimeUTCServerOA = CDbl(TheReturnString(7))
                            End If
                            If UBound(TheReturnString, 1) >= 10 Then DataReceptac.DecryptedString = TheReturnString(10)

                            ' A token is granted only when the status is exactly "ALLOWED" and
                            ' field 10 equals the expected answer to this call's challenge. Any
                            ' other status sends field 1 back as the message text.
                            If DataReceptac.Status = "ALLOWED" Then
                                If KeyLockGetTheCode(sEncrypt) = DataReceptac.DecryptedString Then
                                    DataOut.ServerID = DataReceptac.Identifier12OrMessage
                                    DataOut.CodeWith28Chars = DataReceptac.Code28
                                    DataOut.MessageToPost = ""
                                    DataOut.Frequency = DataReceptac.Frequency
                                    Return DataOut
                                Else
                                    DataOut.ServerID = ""
                                    DataOut.MessageToPost = My.Resources.CodeDoesntMatch
                                    Return DataOut
                                End If
                            Else
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = DataReceptac.Identifier12OrMessage
                                Return DataOut
                            End If
                        Catch ex As Exception
                            DataOut.ServerID = ""
                            DataOut.MessageToPost = ex.Message
                            Return DataOut
                        End Try
                    Case WhichInfoFromServer.BorrowAToken
                        Try
                            ' Only the status, field 1 and field 10 are read in this branch; the
                            ' other DataReceptac fields keep their default values.
                            If UBound(TheReturnString, 1) >= 1 Then DataReceptac.Identifier12OrMessage = TheReturnString(1)

                            If DataReceptac.Status = "ALLOWED" Then
                                DataOut.ServerID = DataReceptac.Identifier12OrMessage
                                DataOut.MessageToPost = ""
                                If UBound(TheReturnString, 1) >= 10 Then DataReceptac.DecryptedString = TheReturnString(10)

                                If KeyLockGetTheCode(sEncrypt) = DataReceptac.DecryptedString Then
                                    DataOut.ServerID = DataReceptac.Identifier12OrMessage
                                    DataOut.CodeWith28Chars = DataReceptac.Code28
                                    DataOut.MessageToPost = ""
                                    DataOut.Frequency = DataReceptac.Frequency
                                    Return DataOut
                                Else
                                    DataOut.ServerID = ""
                                    DataOut.MessageToPost = My.Resources.CodeDoesntMatch
                                    Return DataOut
                                End If
                            Else
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = DataReceptac.Identifier12OrMessage
                                Return DataOut
                            End If
                        Catch ex As Exception
                            DataOut.ServerID = ""
                            DataOut.MessageToPost = ex.Message
                            Return DataOut
                        End Try
                    Case WhichInfoFromServer.ReleaseMyToken
                        Try
                            If UBound(TheReturnString, 1) >= 0 Then DataReceptac.Status = TheReturnString(0)
                            If UBound(TheReturnString, 1) >= 1 Then DataReceptac.Identifier12OrMessage = TheReturnString(1)

                            ' Releasing a token checks only the status; no challenge answer is
                            ' compared.
                            If DataReceptac.Status = "ALLOWED" Then
                                DataOut.ServerID = DataReceptac.Identifier12OrMessage
                                DataOut.MessageToPost = ""
                                Return DataOut
                            Else
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = DataReceptac.Identifier12OrMessage
                                Return DataOut
                            End If
                        Catch ex As Exception
                            DataOut.ServerID = ""
                            DataOut.MessageToPost = ex.Message
                            Return DataOut
                        End Try
                    Case WhichInfoFromServer.ReturnMyToken
                        Try
                            If UBound(TheReturnString, 1) >= 0 Then DataReceptac.Status = TheReturnString(0)
                            If UBound(TheReturnString, 1) >= 1 Then DataReceptac.Identifier12OrMessage = TheReturnString(1)

                            ' The steps mirror BorrowAToken: the status, then field 10 against the
                            ' challenge answer.
                            If DataReceptac.Status = "ALLOWED" Then
                                DataOut.ServerID = DataReceptac.Identifier12OrMessage
                                DataOut.MessageToPost = ""
                                If UBound(TheReturnString, 1) >= 10 Then DataReceptac.DecryptedString = TheReturnString(10)

                                If KeyLockGetTheCode(sEncrypt) = DataReceptac.DecryptedString Then
                                    DataOut.ServerID = DataReceptac.Identifier12OrMessage
                                    DataOut.CodeWith28Chars = DataReceptac.Code28
                                    DataOut.MessageToPost = ""
                                    DataOut.Frequency = DataReceptac.Frequency
                                    Return DataOut
                                Else
                                    DataOut.ServerID = ""
                                    DataOut.MessageToPost = My.Resources.CodeDoesntMatch
                                    Return DataOut
                                End If
                            Else
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = DataReceptac.Identifier12OrMessage
                                Return DataOut
                            End If
                        Catch ex As Exception
                            DataOut.ServerID = ""
                            DataOut.MessageToPost = ex.Message
                            Return DataOut
                        End Try
                End Select
            Else                'Is a web page server
                Dim sServerAddrForWebPage As String
                Select Case DataIn.GetWhatFromServer
                    Case WhichInfoFromServer.GetInformation
                        ' The parameters name the action: getid=yes asks for information,
                        ' frees=YES releases, and borrowstatus 2 or 1 borrows or returns. User
                        ' values are appended to the address as they are.
                        sServerAddrForWebPage = ServAddr & "?guid=" & LicenseVersion.sGUIDForServer & _
                "&frees=" & "NO" & "&name=" & DataIn.UserLogin & "&getid=yes" & _
                 "&longname=" & DataIn.UserName & "&telephone=" & DataIn.UserTelephone & _
                "&email=" & DataIn.UserEmail & "&encoding=" & sEncrypt

                        Dim TempTheServerGUID As String = ""
                        Dim TempIsAllowed As String = ""
                        Dim TempDataOut As OutputDataFromServer

                        TempDataOut = QueryWebPage(sServerAddrForWebPage, TimeOut, TempTheServerGUID, TempIsAllowed)
                        ' The answer counts as success only when QueryWebPage found a LIC value
                        ' and no MESSAGE other than "OK".
                        If TempDataOut.ServerID = "" Or TempDataOut.MessageToPost <> "" Then
                            DataOut.MessageToPost = TempDataOut.MessageToPost
                            DataOut.GotNoResponse = TempDataOut.GotNoResponse
                            DataOut.ServerID = ""
                        Else
                            DataOut = TempDataOut
                        End If

                    Case WhichInfoFromServer.GiveMeAToken
                        'GUID=c4beac10-639e-4656-ab0&SERIAL=NO&name=Myname
                        sServerAddrForWebPage = ServAddr & "?guid=" & LicenseVersion.sGUIDForServer & _
"&frees=" & "NO" & "&name=" & DataIn.UserLogin & "&getid=no" & _
 "&longname=" & DataIn.UserName & "&telephone=" & DataIn.UserTelephone & _
"&email=" & DataIn.UserEmail & "&encoding=" & sEncrypt

                        Dim TheTokenGUID As String = ""
                        Dim IsAllowed As String = ""
                        Dim TempDataOut As OutputDataFromServer

                        TempDataOut = QueryWebPage(sServerAddrForWebPage, TimeOut, TheTokenGUID, IsAllowed)
                        ' IsAllowed is filled from the CODE entry and TheTokenGUID from the RETENC
                        ' entry. A "NOTALLOWED" code fails even when a LIC value came back.
                        If (TempDataOut.ServerID = "" Or TempDataOut.MessageToPost <> "") Or IsAllowed = "NOTALLOWED" Then
                            DataOut.MessageToPost = TempDataOut.MessageToPost
                            DataOut.GotNoResponse = TempDataOut.GotNoResponse
                            DataOut.ServerID = ""
                        Else
                            ' RETENC must equal the answer computed locally from this call's
                            ' challenge, otherwise the token is refused.
                            If KeyLockGetTheCode(sEncrypt) <> TheTokenGUID Then
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = My.Resources.CodeDoesntMatch
                                Return DataOut
                            Else
                                DataOut = TempDataOut
                                Return DataOut
                            End If
                        End If

                    Case WhichInfoFromServer.BorrowAToken
                        ' borrowstatus=2 marks a borrow, with the day count from BorrowUpTo.
                        sServerAddrForWebPage = ServAddr & "?guid=" & LicenseVersion.sGUIDForServer & _
"&frees=" & "NO" & "&name=" & DataIn.UserLogin & "&borrowstatus=2&borrowupto=" & DataIn.BorrowUpTo.ToString & _
"&longname=" & DataIn.UserName & "&telephone=" & DataIn.UserTelephone & _
"&email=" & DataIn.UserEmail & "&encoding=" & sEncrypt

                        Dim TheTokenGUID As String = ""
                        Dim IsAllowed As String = ""

                        Dim TempDataOut As OutputDataFromServer

                        TempDataOut = QueryWebPage(sServerAddrForWebPage, TimeOut, TheTokenGUID, IsAllowed)
                        If (TempDataOut.ServerID = "" Or TempDataOut.MessageToPost <> "") Or IsAllowed = "NOTALLOWED" Then
                            DataOut.MessageToPost = TempDataOut.MessageToPost
                            DataOut.GotNoResponse = TempDataOut.GotNoResponse
                            DataOut.ServerID = ""
                        Else
                            If KeyLockGetTheCode(sEncrypt) <> TheTokenGUID Then
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = My.Resources.CodeDoesntMatch
                                Return DataOut
                            Else
                                DataOut = TempDataOut
                                Return DataOut
                            End If
                        End If

                    Case WhichInfoFromServer.ReleaseMyToken
                        ' frees=YES marks a release. The reply is judged by ServerID and
                        ' MessageToPost alone, without checking the challenge.
                        sServerAddrForWebPage = ServAddr & "?guid=" & LicenseVersion.sGUIDForServer & _
"&frees=" & "YES" & "&name=" & DataIn.UserLogin & "&getid=no" & _
"&longname=" & DataIn.UserName & "&telephone=" & DataIn.UserTelephone & _
"&email=" & DataIn.UserEmail & "&encoding=" & sEncrypt

                        Dim TempTheServerGUID As String = ""
                        Dim TempIsAllowed As String = ""
                        Dim TempDataOut As OutputDataFromServer

                        TempDataOut = QueryWebPage(sServerAddrForWebPage, TimeOut, TempIsAllowed, TempTheServerGUID)
                        If TempDataOut.ServerID = "" Or TempDataOut.MessageToPost <> "" Then
                            DataOut.MessageToPost = TempDataOut.MessageToPost
                            DataOut.GotNoResponse = TempDataOut.GotNoResponse
                            DataOut.ServerID = ""
                        Else
                            DataOut = TempDataOut
                        End If

                    Case WhichInfoFromServer.ReturnMyToken
                        ' borrowstatus=1 with borrowupto=0 marks the return of a borrowed token.
                        sServerAddrForWebPage = ServAddr & "?guid=" & LicenseVersion.sGUIDForServer & _
"&frees=" & "NO" & "&name=" & DataIn.UserLogin & "&borrowstatus=" & "1&borrowupto=" & "0" & _
"&longname=" & DataIn.UserName & "&telephone=" & DataIn.UserTelephone & _
"&email=" & DataIn.UserEmail & "&encoding=" & sEncrypt

                        Dim TheTokenGUID As String = ""
                        Dim IsAllowed As String = ""

                        Dim TempDataOut As OutputDataFromServer

                        TempDataOut = QueryWebPage(sServerAddrForWebPage, TimeOut, TheTokenGUID, IsAllowed)
                        If (TempDataOut.ServerID = "" Or TempDataOut.MessageToPost <> "") Or IsAllowed = "NOTALLOWED" Then
                            DataOut.MessageToPost = TempDataOut.MessageToPost
                            DataOut.GotNoResponse = TempDataOut.GotNoResponse
                            DataOut.ServerID = ""
                        Else
                            If KeyLockGetTheCode(sEncrypt) <> TheTokenGUID Then
                                DataOut.ServerID = ""
                                DataOut.MessageToPost = My.Resources.CodeDoesntMatch
                                Return DataOut
                            Else
                                DataOut = TempDataOut
                                Return DataOut
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Any unexpected exception only sets the message; ServerID keeps the empty value set
            ' at the start of the Try.
            DataOut.MessageToPost = ex.Message
        End Try

        Return DataOut
    End Function

    ''' <summary>
    ''' Loads URL in a new WebBrowser and waits, in steps of 250 ms, until the page text arrives or
    ''' the timer fires. It then parses entries of the form "WORD:value" separated by "~". The CODE
    ''' value goes back through IsAllowed and the RETENC value through TheCodeUnlock; everything
    ''' else goes into the result.
    ''' </summary>
    Private Function QueryWebPage(URL As String, TimeOut As Integer, Optional ByRef TheCodeUnlock As String = "", _
Optional ByRef IsAllowed As String = "") As OutputDataFromServer
        Dim DataOut As OutputDataFromServer
        Try
            ' The shared fields are reset before navigating, so a result or timeout left over from
            ' a previous query cannot end this wait early.
            DocumentResult = ""
            TimeOutReached = False
            TimeOutForWeb.Interval = TimeOut
            TimeOutForWeb.Enabled = True

            WB = New Windows.Forms.WebBrowser
            WB.Navigate(URL)

            ' The loop relies on the DocumentCompleted and Tick handlers changing the two fields
            ' while it waits.
            While DocumentResult = "" And Not TimeOutReached
                CommonUtility.waittick(250)
                ' If the application is closing, the wait stops and an empty result with no
                ' message is returned.
                If LicenseVersion.ApplicationISQuitting = True Then
                    DataOut.ServerID = ""
                    DataOut.MessageToPost = ""
                    Return DataOut
                End If
            End While

            WB.Dispose()
            WB = Nothing
            TimeOutForWeb.Enabled = False

            ' A timeout counts as no response, even if the page would have arrived later.
            If TimeOutReached = True Then
                DataOut.MessageToPost = String.Format(My.Resources.GotNoResponseFromServer, GetSimpleURL(URL))
                DataOut.GotNoResponse = True
                DataOut.ServerID = ""
                Return DataOut
            End If

            Dim TheWord As String, ThePosition As Integer, OneResult As String, AllResults() As String
            DocumentResult = DocumentResult.Trim
            ' For example, "LIC:AB12~FREQ:10~MESSAGE:OK" gives three entries. Each value is the
            ' text after the keyword and its colon.
            AllResults = Split(DocumentResult, "~")
            For TheCounter As Integer = 0 To AllResults.Length - 1
                OneResult = AllResults(TheCounter)
                ThePosition = InStr(OneResult, ":")
                ' Entries with no colon, or with the colon first, are ignored. An unknown keyword
                ' also leaves the result unchanged.
                If ThePosition > 1 Then
                    TheWord = Left(OneResult, ThePosition - 1)
                    Select Case TheWord
                        Case "CODE"
                            'CODE is the result needed for the key validation
                            IsAllowed = Mid(OneResult, Len("CODE") + 2)
                        Case "LIC"
                            'LIC is the id of the key
                            DataOut.ServerID = Mid(OneResult, Len("LIC") + 2)
                        Case "TOTALLIC"
                            'TOTALLIC is the total number of licence on this key
                            If IsNumeric(Mid(OneResult, Len("TOTALLIC") + 2)) Then
                                DataOut.MaxTokens = CInt(Mid(OneResult, Len("TOTALLIC") + 2))
                            End If
                        Case "FREQ"
                            'FREQ is the frequency that the opened programs will query the server 
                            'to ask if the license is still available for him or not
                            If IsNumeric(Mid(OneResult, Len("FREQ") + 2)) Then
                                ' FREQ arrives in minutes and is stored in seconds. For example,
                                ' 10 gives 600, which is kept; 3 gives 180, raised to 300; 20
                                ' gives 1200, which is set to 300; a non-numeric value gives 300.
                                DataOut.Frequency = CInt(Mid(OneResult, Len("FREQ") + 2)) * 60
                                ' Should be maximum 15 minutes and minimum 5 minutes
                                If DataOut.Frequency < 300 Then DataOut.Frequency = 300
                                If DataOut.Frequency > (900) Then DataOut.Frequency = 300
                            Else
                                DataOut.Frequency = 300
                            End If
                        Case "CODE28"
                            'CODE28 is the result code if the request is sucessfull without the ALPHA 
                            'extension
                            DataOut.CodeWith28Chars = Mid(OneResult, Len("CODE28") + 2)
                        Case "UNIVERSALTIME"
                            'Gets back the date time of the server since 1899 12 30
                            Dim TempDateTime As String = Mid(OneResult, Len("UNIVERSALTIME") + 2)
                            If InStr(TempDateTime, ".") > 0 Then
                                Mid(TempDateTime, InStr(TempDateTime, "."), 1) = _
My.Application.Culture.NumberFormat.NumberDecimalSeparator
                            End If
                            If IsNumeric(TempDateTime) Then DataOut.DateTimeUTCServerOA = CDbl(TempDateTime)
                        Case "MAXTOKENS"
                            'Gets back the number of token a user can borrow
                            If IsNumeric(Mid(OneResult, Len("MAXTOKENS") + 2)) Then _
DataOut.MaxTokenToBorrow = CInt(Mid(OneResult, Len("MAXTOKENS") + 2))
                        Case "MAXDAYS"
                            'Gets back the maximum number of days a user can borrow a token
                            If IsNumeric(Mid(OneResult, Len("MAXDAYS") + 2)) Then _
DataOut.MaxDaysToBorrow = CInt(Mid(OneResult, Len("MAXDAYS") + 2))
                        Case "MESSAGE"
                            'MESSAGE contains error messages
                            DataOut.MessageToPost = Mid(OneResult, Len("MESSAGE") + 2)
                        Case "RETENC"
                            'RETENC contains the resultat encrypted for validation instead of the CODE 
                            ' which is visible by anyone on the HTML file
                            TheCodeUnlock = Mid(OneResult, Len("RETENC") + 2)
                    End Select
                End If
            Next

            ' A MESSAGE of "OK" means success, so it is cleared; callers treat any non-empty
            ' message as failure.
            If DataOut.MessageToPost = "OK" Then DataOut.MessageToPost = ""

        Catch ex As Exception
            DataOut.ServerID = ""
            DataOut.MessageToPost = ex.Message
        End Try

        Return DataOut
    End Function

    ''' <summary>
    ''' Each of the 24 random bytes is taken modulo 26 and shifted into "A" to "Z". For example,
    ''' byte 200 gives 200 mod 26 = 18, and 18 + 65 = 83, which is "S".
    ''' </summary>
    Private Function GetRandom24() As String
        'To generate a string of 24 characters long with ALPHA only
        Dim RandomBytes(23) As Byte, IndexRandom As Integer, temp As Integer

        GetRandom24 = ""
        Using TheGenerator As New System.Security.Cryptography.RNGCryptoServiceProvider
            TheGenerator.GetBytes(RandomBytes)
        End Using
        For temp = 1 To 24
            IndexRandom = RandomBytes(temp - 1) Mod 26
            If IndexRandom > 25 Then IndexRandom = 25
            If IndexRandom < 0 Then IndexRandom = 0
            IndexRandom += 65
            GetRandom24 = GetRandom24 & Chr(IndexRandom)
        Next
    End Function

    ''' <summary>
    ''' Turns a 24-letter challenge into the answer the server must return. The method builds a
    ''' position-weighted sum of character codes and brings it into a fixed range. It then mixes the
    ''' sum with constant XOR and addition steps and writes the result as four base-255 digits plus
    ''' a suffix. It must produce the same value as the server does for the same challenge.
    ''' </summary>
    Private Function KeyLockGetTheCode(ThePassedCodeGot As String) As String
        ' Input is forced to exactly 24 characters: padded with "A" or truncated.
        If Len(ThePassedCodeGot) < 24 Then
            ThePassedCodeGot = ThePassedCodeGot & "AAAAAAAAAAAAAAAAAAAAAAAA"
            ThePassedCodeGot = Left(ThePassedCodeGot, 24)
        ElseIf Len(ThePassedCodeGot) > 24 Then
            ThePassedCodeGot = Left(ThePassedCodeGot, 24)
        End If

        Dim IndexRandom As Integer, IndexAddition As Long
        Dim TempA As Integer, TempR As Integer, TempG As Integer, TempB As Integer
        Dim ReturnUnlockCodeOC As String, Temp4 As String
        IndexAddition = 0

        For IndexRandom = 1 To 24
            ' Each character code is multiplied by its 1-based position. For example, 24 "A"s give
            ' 65 × (1 + 2 + … + 24) = 65 × 300 = 19500.
            IndexAddition = IndexAddition + (Asc(Mid(ThePassedCodeGot, IndexRandom, 1)) * IndexRandom)
        Next

        ' Doubling until the value reaches 255³ (16581375), then halving while it is above that,
        ' leaves a value in the upper half of that range. For example, 19500 doubles up to
        ' 19968000 and halves back to 9984000.
        Do While IndexAddition < (255 * 255 * 255)
            IndexAddition = IndexAddition * 2
        Loop
        Do While IndexAddition > (255 * 255 * 255)
            IndexAddition = IndexAddition / 2
        Loop
        ' For 9984000, bit 8 is clear, so XOR 256 gives 9984256. Adding 796186 gives 10780442, and
        ' XOR 123 changes only the low 7 bits, from 26 to 97, giving 10780513.
        IndexAddition = IndexAddition Xor 256
        IndexAddition = IndexAddition + 796186
        IndexAddition = IndexAddition Xor 123
        If IndexAddition < 0 Then
            IndexAddition = -IndexAddition
        End If

        ' The value is split into base-255 digits. With the range above, TempA can only be 0 or 1.
        ' For 10780513: TempA is 0, TempR is 165 (remainder 51388), TempG is 201, and TempB is
        ' 133.
        TempA = Fix(IndexAddition / (255 * 255 * 255))
        If TempA < 0 Then
            TempA = -TempA
        End If
        If TempA > 255 Then
            TempA = 255
        End If

        TempR = Fix((IndexAddition - (TempA * 255 * 255 * 255)) / (255 * 255))
        If TempR < 0 Then
            TempR = -TempR
        End If
        If TempR > 255 Then
            TempR = 255
        End If

        TempG = Fix((IndexAddition - (TempA * 255 * 255 * 255) - (TempR * 255 * 255)) / 255)
        If TempG < 0 Then
            TempG = -TempG
        End If
        If TempG > 255 Then
            TempG = 255
        End If

        TempB = Fix(IndexAddition - (TempA * 255 * 255 * 255) - (TempR * 255 * 255) - (TempG * 255))
        If TempB < 0 Then
            TempB = -TempB
        End If
        If TempB > 255 Then
            TempB = 255
        End If

        ' The digits are written in the order B, A, R, G without padding, followed by "Z". The
        ' example gives "1330165201Z".
        ReturnUnlockCodeOC = Format(TempB, "0") & Format(TempA, "0") & Format(TempR, "0") & Format(TempG, "0") & "Z"
        ' Two more digit pairs come from the codes of the third and fifth characters. In the
        ' example, "3" (code 51) minus 30 gives "21" and "1" (code 49) minus 40 gives "09", so the
        ' answer is "1330165201Z2109".
        Temp4 = Format(Asc(Mid(ReturnUnlockCodeOC, 3, 1)) - 30, "00") & Format(Asc(Mid(ReturnUnlockCodeOC, 5, 1)) - 40, "00")
        KeyLockGetTheCode = ReturnUnlockCodeOC & Temp4
    End Function
End Class
