Option Compare Text
Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports nsoftware.IPWorks

Public Module Globals

    'Globals
    Public blnConnected As Boolean
    Public blnDebugLog As Boolean
    Public blnDialogOpen As Boolean
    Public blnDisplayingUSB As Boolean
    Public blnKeycodeVerified As Boolean = False
    Public blnEnableAutoupdate As Boolean
    Public blnAutoupdateRestart As Boolean
    Public blnInVSDevelopment As Boolean
    Public blnRestarting As Boolean
    Public blnStartMinimized As Boolean
    Public blnVOX As Boolean
    Public dttActivity As Date
    Public intBPM As Integer
    Public intChannelPointer As Integer
    Public intCurrentInterval As Integer = 1
    Public intDataInQueued As Integer
    Public intDataInConfirmed As Integer
    Public intDataOutQueued As Integer
    Public intDataOutConfirmed As Integer
    Public intDefaultMaxConnectTime As Integer = 30
    Public intFrequency As Integer
    Public intLogsTTLWeeks As Integer
    Public intPeakBPM As Integer
    Public intSecondsRemainingToday As Integer
    Public intTNCProcessId As Integer = -1
    Public intTotalSessionBytes As Integer
    Public objAutoupdate As Autoupdate
    Public objChannelsReport As ChannelsReport
    Public objINIFile As RMS_WINMOR.INIFile
    Public objINIFileLock As New Object
    Public objLogs As Logs
    Public objRadio As Radio
    Public objRangeBearing As New RangeBearing
    Public objScheduler As Scheduler
    Public objWINMOR As WINMOR
    Public objSELSALORServers As SELSALORServers
    Private dicGridSquares As Dictionary(Of String, String)
    Public queEvents As Queue = Queue.Synchronized(New Queue)
    Public queLogs As Queue = Queue.Synchronized(New Queue)
    Public queMainDisplay As Queue = Queue.Synchronized(New Queue)
    Public queMainStatus As Queue = Queue.Synchronized(New Queue)
    Public strBaseCallsign As String
    Public strCity As String
    Public strComment As String
    Public strCountry As String
    Public strCurrentSession As String = "WINMOR"
    Public strDataDirectory As String
    Public strExecutionDirectory As String
    Public strHamTelnetPassword As String = "YOUR_HAM_TELNET_PASSWORD"
    Public strKeycode As String
    Public strLogDirectory As String
    Public strMarsTelnetPassword As String = "YOUR_MARS_TELNET_PASSWORD"
    Public strOperatingHours As String
    Public strPassword As String
    Public strPhoneNumber As String
    Public strPostalCode As String
    Public strProductName As String
    Public strProductVersion As String
    Public strProvince As String
    Public strSignonText As String = "RMS WINMOR Test Site"
    Public strSiteGridSquare As String
    Public strStreetAddress1 As String
    Public strStreetAddress2 As String
    Public strSysopEmailAddress As String
    Public strSysopName As String
    Public strSysopWebsite As String
    Public strTNCVersion As String

    Public Enum ClientType
        Unknown = 0
        Telpac = 1
        Simple = 2
        Airmail = 3
        Paclink = 4
        FBB = 5
        Browser = 6
        Outpost = 7
    End Enum

    Public Structure Attachment
        Dim FileName As String
        Dim Image() As Byte
    End Structure

    Public Sub AddGridSquare(strCallsign As String, strGridSquare As String)

        'Adds a gridsquare to the dictionary

        If dicGridSquares Is Nothing Then dicGridSquares = New Dictionary(Of String, String)

        strGridSquare = strGridSquare.Replace("(", "")
        strGridSquare = strGridSquare.Replace(")", "")

        If Globals.IsValidCallsign(strCallsign) Then
            If Globals.IsValidGridSquare(strGridSquare.ToUpper) Then
                If dicGridSquares.ContainsKey(strCallsign.ToUpper) Then dicGridSquares.Remove(strCallsign.ToUpper)
                dicGridSquares.Add(strCallsign.ToUpper, strGridSquare.ToUpper)
            End If
        End If

    End Sub

    Public Function GenerateHash(ByVal SourceText As String) As String

        'Retrieve an ASCII byte array based on the source text
        Dim ByteSource() As Byte = Encoding.ASCII.GetBytes(SourceText)

        'Instantiate an MD5 Provider object
        Dim objMd5 As New MD5CryptoServiceProvider

        'Compute the hash value from the source
        Dim ByteHash() As Byte = objMd5.ComputeHash(ByteSource)

        'And convert it to a hex string for return
        Return BitConverter.ToString(ByteHash).Replace("-", "")

    End Function

    Public Function GenerateWinmorKey(ByVal strCallsign As String) As String

        'Generate and verify accompanying hash used in manual setup of WINMOR initialization file with telnet, RMS Express etc compatibility

        'Be sure to enforce call sign standards so user key will be same as stored key

        strCallsign = (strCallsign.ToUpper)

        If strCallsign.Contains("-") Then strCallsign = strCallsign.Substring(0, (strCallsign.IndexOf("-")))

        If Not IsValidCallsign(strCallsign) Then Return ""

        Return Globals.GenerateHash(Globals.GenerateHash("WINMOR - " & strCallsign))

    End Function

    Public Function GetBytes(ByVal strText As String) As Byte()

        'Returns a byte array based on the supplied string

        Dim bytBuffer() As Byte = New Byte((strText.Length - 1)) {}

        For intPtr As Integer = 0 To (bytBuffer.Length - 1)

            bytBuffer(intPtr) = CByte(Asc(strText.Substring(intPtr, 1)))

        Next

        Return bytBuffer

    End Function

    Public Function GetGridSquare(strCallsign As String) As String

        'Returns the GridSquare as stored in the dictionary of grid squares in collection

        If dicGridSquares Is Nothing Then dicGridSquares = New Dictionary(Of String, String)

        If dicGridSquares.ContainsKey(strCallsign) Then
            Return dicGridSquares.Item(strCallsign)
        Else
            Return ""
        End If

    End Function

    Public Sub GetGridSquares()

        'Loads the dictionary of grid squares maintained by winlinkname-gridsquare
        'Then support doing distance/bearing calculations

        Dim strText As String
        Dim strData() As String

        If dicGridSquares Is Nothing Then dicGridSquares = New Dictionary(Of String, String)
        dicGridSquares.Clear()

        If My.Computer.FileSystem.FileExists(strDataDirectory & "Grid Squares.txt") Then

            strText = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Grid Squares.txt")

            Dim oReader As StringReader = New StringReader(strText)

            Do

                Dim Line As String = oReader.ReadLine()
                If IsNothing(Line) Then Exit Do
                If Line = "" Then Exit Do

                strData = Line.Split(CChar(" "))

                If strData.Length > 1 Then
                    If IsValidCallsign(strData(0)) Then
                        If IsValidGridSquare(strData(1)) Then
                            dicGridSquares.Add(strData(0), strData(1))
                        End If
                    End If
                End If

            Loop

        End If

    End Sub

    Public Function GetString(ByVal bytBuffer() As Byte, Optional ByVal intFirst As Integer = 0, Optional ByVal intLast As Integer = -1) As String

        'Returns content of a byte array from intFirst to intLast or to end of array

        If intFirst > bytBuffer.GetUpperBound(0) Then Return ""
        If intLast = -1 Or intLast > bytBuffer.GetUpperBound(0) Then intLast = bytBuffer.GetUpperBound(0)

        Dim stbTemp As StringBuilder = New StringBuilder

        For b As Integer = intFirst To intLast
            Dim bytValue As Byte = bytBuffer(b)
            If bytValue > 0 Then
                stbTemp.Append(Chr(bytValue))
            End If
        Next

        Return stbTemp.ToString

    End Function

    Public Function IsInAutomaticSubband(intCenterFrequency As Integer) As Boolean

        'Return True if within amateur automatic subbands
        'Save for future automatic subband calculations

        If intCenterFrequency > 3584500 And intCenterFrequency < 3600500 Then Return True 'Main HF subband
        If intCenterFrequency > 7099500 And intCenterFrequency < 7105500 Then Return True 'Main HF subband
        If intCenterFrequency > 10139500 And intCenterFrequency < 10150000 Then Return True
        If intCenterFrequency > 14095000 And intCenterFrequency < 14112000 Then Return True 'Main HF subband
        If intCenterFrequency > 18104400 And intCenterFrequency < 18110500 Then Return True
        If intCenterFrequency > 21085000 And intCenterFrequency < 21100500 Then Return True 'Main HF subband
        If intCenterFrequency > 24924500 And intCenterFrequency < 24930500 Then Return True '24929500 dial + 1000 side

        Return False

    End Function

    Public Function IsNorthAmericanCallsign(strCallsign As String) As Boolean

        Dim objRegEx As New Regex("^[AKNWaknw]")        'Start with AKNW
        If objRegEx.IsMatch(strCallsign) Then Return True
        objRegEx = New Regex("^[Vv][AEOYaeoy]")
        If objRegEx.IsMatch(strCallsign) Then Return True
        objRegEx = New Regex("^[Xx][Ee]")
        If objRegEx.IsMatch(strCallsign) Then Return True

        Return False

    End Function

    Public Function IsValidCallsign(strCallsign As String) As Boolean

        If IsValidHamCallsign(strCallsign) Then Return True
        If IsValidMARSCallsign(strCallsign) Then Return True
        Return False

    End Function

    Public Function IsValidGridSquare(strGridSquare As String) As Boolean

        'True gridsquares are two uppercase letters, two numbers, followed by two lowercase letters
        'but we'll be forgiving in this test and not worry about case
        'at least until the point we establish something worth testing on

        If strGridSquare.Length <> 6 Then Return False

        Dim objRegEx As New Regex("^[A-Z][A-Z][0-9][0-9][A-Z][A-Z]")
        If objRegEx.IsMatch(strGridSquare) Then Return True

        Return False

    End Function

    Public Function IsValidHamCallsign(strCallsign As String) As Boolean

        'Return true if matched
        'Allow for any SSID

        strCallsign = strCallsign.ToUpper.Trim

        Dim intSSID As Integer = strCallsign.IndexOf("-")

        If intSSID = -1 Then
            If strCallsign.Length < 3 Or strCallsign.Length > 6 Then Return False
        Else
            If strCallsign.Length < 3 Or strCallsign.Length > 9 Then Return False
        End If

        Dim objRegEx As New Regex("^[A-Z][A-Z][0-9][A-Z]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)
        objRegEx = New Regex("^[A-Z][0-9][A-Z]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)
        objRegEx = New Regex("^[A-Z][0-9][0-9][A-Z]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)
        objRegEx = New Regex("^[0-9][A-Z][0-9][A-Z]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)
        objRegEx = New Regex("^[0-9][A-Z][A-Z][0-9][A-Z]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)

        Return Globals.IsValidUKCadetCallsign(strCallsign)

    End Function

    Public Function IsValidMARSCallsign(strCallsign As String) As Boolean

        strCallsign = strCallsign.ToUpper
        Dim blnReturn As Boolean

        If strCallsign.StartsWith("M") Then Return False

        Dim objRegEx As New Regex("^[A-Z][A-Z][A-Z][0-9]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)

        Return blnReturn

    End Function

    Public Function IsValidSSID(strCallsign As String) As Boolean

        Return True

    End Function

    Public Function IsValidPortName(ByVal strPortToTest As String) As Boolean

        'Test the port names against the list of ports on the machine and see if in list

        Dim strPorts() As String = SerialPort.GetPortNames()

        If strPorts.Length > 0 Then
            For Each strPort As String In strPorts
                If strPort = strPortToTest Then Return True
            Next
        End If

        Return False

    End Function

    Public Function IsValidTacticalAddress(strCallsign As String) As Boolean

        'No control characters allowed in tactical address
        Dim blnSSIDBegun As Boolean = False

        strCallsign = strCallsign.ToUpper.Trim

        If strCallsign.Length < 3 Or strCallsign.Length > 12 Then Return False

        Dim arrChars() As Char = strCallsign.ToCharArray

        For Each chrChar As Char In arrChars
            If chrChar.CompareTo("-"c) = 0 Then blnSSIDBegun = True
            If Not blnSSIDBegun Then
                If chrChar.CompareTo("A"c) < 0 Or chrChar.CompareTo("Z"c) > 0 Then Return False
            Else
                If Not ((chrChar.CompareTo("A"c) >= 0 And chrChar.CompareTo("Z"c) <= 0) _
                    Or (chrChar.CompareTo("0"c) >= 0 And chrChar.CompareTo("9"c) <= 0) _
                    Or chrChar.CompareTo("-"c) = 0) Then Return False
            End If
        Next

        Return True

    End Function

    Public Function IsValidUKCadetCallsign(strCallsign As String) As Boolean

        'Currently do not enforce that UK cadets be in preassigned list in SELSALOR database
        strCallsign = strCallsign.ToUpper
        Dim blnReturn As Boolean

        Dim objRegEx As New Regex("^[M][A-Z][A-Z][0-9]")
        If objRegEx.IsMatch(strCallsign) Then Return IsValidSSID(strCallsign)

        Return blnReturn

    End Function

    Public Sub OnCallsignHeard(strResponse As String)

        'Called after confirmed connection and MONCALL response
        'Because Grid Square value will change from time to time, update it in collection and file

        'Add timestamp to content from TNC
        strResponse = strResponse.Replace("MONCALL", Globals.Timestamp)

        'Load previous entries into memory if file exists
        Dim strPrevious As String
        If My.Computer.FileSystem.FileExists(strLogDirectory & "Callsigns Heard.log") Then
            strPrevious = My.Computer.FileSystem.ReadAllText(strLogDirectory & "Callsigns Heard.log")
        Else
            strPrevious = ""
        End If

        'Then for this to fit in with currently defined objects, we have to split even though we then recombine
        'Add gridsquare from this response to our dictionary of gridsquares
        Dim strOut() As String = strResponse.Split(CChar(" "))
        Globals.AddGridSquare(strOut(2), strOut(3))

        Dim stbData As New StringBuilder
        Dim objReader As StringReader = New StringReader(strPrevious)

        'The new entry is first in the list to display
        stbData.Append(strResponse & vbCrLf)

        Do
            Dim strEntry As String = objReader.ReadLine
            If strEntry IsNot Nothing And strEntry <> "" Then
                Dim strData() As String = strEntry.Split(CChar(" "))

                'Don't include in list if this call has already appeared
                'This means we have discarded a later entry, yes, but it is an older value
                If strData(2) = strOut(2) Then Continue Do

                'Otherwise include on the list truncating if older than 48 hours
                If CDate(strData(0) & " " & strData(1)) > (DateTime.UtcNow.AddHours(-48)) Then
                    stbData.Append(strEntry & vbCrLf)
                End If
            Else
                Exit Do
            End If
        Loop

        Try
            My.Computer.FileSystem.WriteAllText(strLogDirectory & "Callsigns Heard.log", stbData.ToString, False)
        Catch
        End Try
        Threading.Thread.Sleep(100)

    End Sub

    Public Sub Restart()

        If blnRestarting Then Exit Sub
        blnRestarting = True

        If objWINMOR IsNot Nothing Then
            objWINMOR.Close()
            objWINMOR = Nothing
        End If

        If blnInVSDevelopment Then
            If blnDebugLog Then queLogs.Enqueue("CMain.Close called from Restart()")
            Main.Close()
        Else
            If blnDebugLog Then queLogs.Enqueue("CApplication.Restart called from Restart()")
            Application.Restart()
        End If

    End Sub

    Public Sub SaveGridSquares()

        'Saves the dictionary of grid squares maintained by winlinkname-gridsquare

        If dicGridSquares Is Nothing Then dicGridSquares = New Dictionary(Of String, String)
        Dim stbText As New StringBuilder
        Dim strKey, strValue As String

        For Each strKey In dicGridSquares.Keys
            strValue = dicGridSquares.Item(strKey)
            stbText.Append(strKey & " " & strValue & vbCrLf)
        Next

        Try
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "Grid Squares.txt", stbText.ToString, False)
        Catch
        End Try

        Threading.Thread.Sleep(100)

    End Sub

    Public Function StringToSQL(ByVal strText As String) As String

        'Modify source text for valid SQL embedded in DML

        Dim stbSQL As New StringBuilder
        Dim chrText As Char

        For intIndex As Integer = 0 To strText.Length - 1
            chrText = strText(intIndex)
            If chrText = "\" Then   'Handle generic backslash, for regex, for example
                stbSQL.Append("\\")
            ElseIf chrText = CChar("'") Then
                stbSQL.Append("\'")
            ElseIf chrText >= Chr(145) And chrText <= Chr(146) Then
                stbSQL.Append("\'")
            Else
                stbSQL.Append(chrText)
            End If
        Next

        Return stbSQL.ToString

    End Function

    Public Function Timestamp() As String

        'Return 24-hour zulu format for current date time
        Return Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm")

    End Function

    Public Function TimestampEx() As String

        'Return 24-hour zulu format for current date time, extended version
        Return Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss")

    End Function

    Private Function VerificationConfirmed(ByVal strKeycode As String) As Boolean

        'Verifies keycode against last stored

        Dim strCurrent As String

        strCurrent = objINIFile.GetString("Site Properties", "Installation Code", "")

        Return strCurrent = Globals.GenerateHash(strBaseCallsign & strKeycode)

    End Function

    Private Sub VerificationSave(ByVal strKeycode As String)

        'Hashes keycode with base callsign to detect change in callsign or keycode

        objINIFile.WriteString("Site Properties", "Installation Code", Globals.GenerateHash(strBaseCallsign & strKeycode))
        objINIFile.Flush()

    End Sub

    Public Function VerifyKeycode(ByVal strBaseCallsign As String, ByVal strKeycode As String) As Boolean

        'With the information supplied by the sysop, verify the keycode online if the CMS is available
        'Use the existing keycode check if not available, just not catch changes in the info, or revocation of HF access if onlilne

        If SELSALORServers.UseRMSRelay Then
            VerifyKeycode = VerificationConfirmed(strKeycode)
            If VerifyKeycode Then
                queEvents.Enqueue("G *** Keycode verified" & vbCrLf)
            Else
                queEvents.Enqueue("R *** Keycode could not be verified" & vbCrLf)
            End If
            Exit Function
        End If

        If Not objSELSALORServers.IsCMSAvailable() Then
            VerifyKeycode = VerificationConfirmed(strKeycode)
            If VerifyKeycode Then
                queEvents.Enqueue("G *** Keycode verified" & vbCrLf)
            Else
                queEvents.Enqueue("R *** Keycode could not be verified" & vbCrLf)
            End If
            Exit Function
        End If

        Dim strSQL As String
        strSQL = "SELECT Keycode, HFEnabled FROM Keycodes WHERE Callsign ='" & StringToSQL(strBaseCallsign) & "'"

        Dim objCMSAccess As CMSAccess = New CMSAccess(strBaseCallsign, objSELSALORServers.GetCurrentCMSSite())
        Dim blnReturn As Boolean = False

        Try

            Dim objDataSet As DataSet = objCMSAccess.FillDataSet(strSQL, "Records")

            If objDataSet.Tables(0).Rows.Count = 1 Then

                Dim strKeycodeFromDatabase As String = objDataSet.Tables(0).Rows.Item(0).Item(0).ToString
                Dim blnHFEnabled As Boolean = CBool(objDataSet.Tables(0).Rows.Item(0).Item(1))

                If strKeycodeFromDatabase = strKeycode And blnHFEnabled Then
                    queEvents.Enqueue("G *** Keycode verified" & vbCrLf)
                    blnReturn = True
                ElseIf strKeycodeFromDatabase = strKeycode And Not blnHFEnabled Then
                    queEvents.Enqueue("R *** Keycode found but HF not enabled for base call " & strBaseCallsign & vbCrLf)
                    blnReturn = False
                Else
                    queEvents.Enqueue("R *** Keycode does not match CMS Database for base call " & strBaseCallsign & vbCrLf)
                    blnReturn = False
                End If

                VerificationSave(strKeycode)
                objDataSet.Dispose()

            Else
                queEvents.Enqueue("R *** Keycode not found for base call " & strBaseCallsign & ".  Contact SELSALOR network administrator." & vbCrLf)
                blnReturn = False
            End If

        Catch
            'No connection to database, use INI file keycode
            blnReturn = VerificationConfirmed(strKeycode)
            'No success reporting on fallback code because network problems are likely to continue to be intermittent
        End Try

        Return blnReturn

    End Function

End Module
