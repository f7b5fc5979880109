Option Compare Text
Imports nsoftware.IPWorks

Public Class CMSAccess
    ''' <summary>
    ''' The connection that each request opens; its OnDataIn handler drives the exchange that
    ''' PostRequest waits on.
    ''' </summary>
    Private WithEvents objIpport As Ipport

    ''' <summary>
    ''' Cleared before each outbound query and not otherwise filled or read here.
    ''' </summary>
    Private queTCP As New Queue
    ''' <summary>
    ''' Watchdog for PostRequest. Its Elapsed handler only sets blnQueryTimeout, which the wait loop
    ''' checks once a second.
    ''' </summary>
    Private tmrTCP As System.Timers.Timer

    ''' <summary>
    ''' Set by PostRequest so that the first data after connecting is taken as the server's
    ''' challenge, not as a response record.
    ''' </summary>
    Private blnStart As Boolean
    Private blnQueryTimeout As Boolean
    Private blnAborted As Boolean
    Private blnComplete As Boolean
    Private blnReturn As Boolean
    Private intReturn As Integer
    Private strReturn As String
    Private strCallsign As String
    Private strRegisteredCallsign As String
    Private strRecordType As String
    Private strPendingSQL As String
    Private strChallenge As String
    Private strErrorResponse As String
    Private strStringToSend As String
    ''' <summary>
    ''' Points at the caller's list from ExecuteQuery, so ProcessResponse fills that list in place.
    ''' </summary>
    Private aryRows As ArrayList
    Private lngMask As Long
    Sub New(ByVal strNewCallsign As String, ByVal strIPAddress As String)
        strCallsign = strNewCallsign

        Dim objChars As Char() = strCallsign.ToCharArray
        Dim lngSum As Long = 0

        Dim chrTemp As Char
        For Each chrTemp In objChars
            lngSum = lngSum + Asc(chrTemp)
        Next

        ' The mask is the sum of the callsign's character codes times 787350 (1 + 4963 + 782386).
        ' For callsign "AB", 65 + 66 = 131, so the mask is 103142850.
        lngMask = lngSum + (lngSum * 4963) + (lngSum * 782386)

        objIpport = New Ipport()

        objIpport.RemoteHost = strIPAddress
        objIpport.RemotePort = 8775
        objIpport.Timeout = 180
        objIpport.Linger = True

        AddHandler objIpport.OnDataIn, AddressOf OnDataIn

        tmrTCP = New System.Timers.Timer

        AddHandler tmrTCP.Elapsed, AddressOf OnTCPTimer

        ' Two minutes by default; PostRequest sets the interval again and starts the timer on
        ' every request.
        tmrTCP.Interval = 120000
        tmrTCP.Enabled = False
    End Sub
    Public Sub Close()
        ' Setting blnAborted also ends any wait loop running in PostRequest.
        blnAborted = True

        If IsNothing(objIpport) = False Then
            objIpport.Dispose()
        End If
    End Sub
    Public Function IsHostResponding() As Boolean
        Try
            ' A type 08 echo with a 20-second watchdog; any raised error counts as not responding.
            If ExecuteEcho("OK") = "OK" Then
                Return True
            End If

            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Holds the text of the latest failure; PostRequest clears it at the start of each request.
    ''' </summary>
    Public Function GetLastError() As String
        Return strErrorResponse
    End Function
    Public ReadOnly Property IsLinkInProgress() As Boolean
        Get
            If objIpport Is Nothing Then
                Return False
            End If

            Return objIpport.Connected
        End Get
    End Property
    Public Function ExecuteNonQuery(ByVal strSQL As String) As Integer
        ' Any statement that does not begin with "SELECT " is sent as record type 02. Option
        ' Compare Text makes the check case-insensitive.
        If strSQL.ToUpper.StartsWith("SELECT ") = False Then
            If strSQL.Length > 1000 Then

                ' A large statement needs a bigger outbound buffer; the extra 1000 characters
                ' cover the 33-character header placed in front of it.
                objIpport.Config("OutBufferSize=" & (strSQL.Length + 1000).ToString)
            End If

            strRecordType = "02"
            strPendingSQL = strSQL

            Try
                PostRequest()
            Catch ex As Exception
                ' Error[32032]0=32032;1=An error occurred posting SQL records to the CMS;
                Err.Raise(32032, , Err.Description)
            End Try

            ' intReturn comes from the server's reply in ProcessResponse; -1 marks a type 00 error
            ' record.
            If intReturn <> -1 Then
                Return intReturn
            End If

            ' Error[32001]0=32001;1=%;
            Err.Raise(32001, , "[32001] " & strErrorResponse)
            Return -1
        Else
            ' Error[32002]0=32002;1=Function limited to INSERT, REPLACE, UPDATE, and DELETE SQL statements;
            Err.Raise(32002, , "Function limited to INSERT, REPLACE, UPDATE, and DELETE SQL statements")
        End If
    End Function
    Public Function ExecuteNonQueryGlobally(ByVal strSQL As String) As Integer
        Try
            ' This local shadows the field, so the first statement's count survives the second
            ' ExecuteNonQuery call, which overwrites the field.
            Dim intReturn As Integer
            intReturn = ExecuteNonQuery(strSQL)

            If intReturn = -1 Then
                Return -1
            End If

            ' Logs the executed statement, escaped by StringToSQL, in Datasync under callsign
            ' 'CMS'. The first count is returned only if this insert also succeeds.
            If ExecuteNonQuery("INSERT INTO Datasync (Timestamp, Callsign, Record) VALUES ('" & Timestamp() & "', 'CMS', '" & StringToSQL(strSQL) & "')") <> -1 Then
                Return intReturn
            Else
                Return -1
            End If
        Catch
            ' Error[22005]0=22005;1=Error globally replicating SQL record;
            Err.Raise(22005, , Err.Description)
            Return -1
        End Try
    End Function
    Public Function ExecuteQuery(ByVal strSQL As String, ByRef aryResponse As ArrayList) As Integer
        Dim strMsg As String
        strMsg = ""

        If strSQL.ToUpper.StartsWith("SELECT ") Then
            objIpport.Config("InBufferSize=8192")
            ' ProcessResponse clears this list and adds one String() per row, so the caller's
            ' aryResponse gets the result set.
            aryRows = aryResponse
            strRecordType = "04"
            strPendingSQL = strSQL
            PostRequest()

            ' For a SELECT the return value is the number of rows received.
            If intReturn <> -1 Then
                Return intReturn
            End If

            strMsg = "[32005] " & strErrorResponse
            Return -1
        Else
            strMsg = "[32006] Function limited to SELECT SQL statements"
        End If

        If strMsg <> "" Then
            ' Error[32000]0=32000;1=%;
            Err.Raise(32000, , strMsg)
            Return -1
        End If

        Return intReturn
    End Function
    Public Function ExecuteExistsQuery(ByVal strSQL As String) As Boolean
        ' The type 05 reply carries a number, and any nonzero value means true. Unlike the other
        ' methods, no check is made on the statement's form.
        strRecordType = "05"
        strPendingSQL = strSQL
        PostRequest()

        If intReturn <> -1 Then
            Return intReturn <> 0
        End If

        ' Error[32007]0=32007;1=%;
        Err.Raise(32007, , "[32007] " & strErrorResponse)

        Return False
    End Function
    Public Function ExecuteEcho(ByVal strText As String) As String
        strRecordType = "08"
        strPendingSQL = strText
        PostRequest(20000)

        If intReturn <> -1 Then
            Return strReturn
        End If

        ' Error[32008]0=32008;1=%;
        Err.Raise(32008, , "[32008] " & strErrorResponse)

        Return ""
    End Function
    Public Function FillDataSet(ByVal strSQL As String, Optional ByVal strTableName As String = "Records") As DataSet
        Dim aryResponse As New ArrayList
        Dim objResponse As DataSet
        Dim dtaResultSet As DataSet
        Dim intCols As Integer
        Dim intRow As Integer

        Dim aryRow As String()

        ' Zero rows or a failed query gives Nothing, not an empty DataSet.
        If ExecuteQuery(strSQL, aryResponse) < 1 Then
            Return Nothing
        End If

        Try
            ' The column count comes from the first row; a later row with more fields makes
            ' Rows.Add throw, which lands in the Catch.
            intCols = CType(aryResponse.Item(0), String()).Length

            objResponse = New DataSet

            objResponse.Tables.Add(strTableName)

            For intRow = 0 To intCols - 1
                ' Columns are named by position: "0", "1", and so on.
                objResponse.Tables(0).Columns.Add(intRow.ToString())
            Next

            For Each aryRow In aryResponse
                ' Only the first field is checked; a value that IsDate accepts is rewritten in
                ' yyyy/MM/dd HH:mm form.
                If IsDate(aryRow(0)) Then
                    aryRow(0) = Format(CDate(aryRow(0)), "yyyy/MM/dd HH:mm")
                End If

                objResponse.Tables(0).Rows.Add(aryRow)
            Next

            dtaResultSet = objResponse
        Catch
            ' Error[32028]0=32028;1=%;
            Err.Raise(32028, , "[32028] " & strErrorResponse)
            dtaResultSet = Nothing
        End Try

        Return dtaResultSet
    End Function
    Public Function FillSingleValue(ByVal strSQL As String) As String
        Try
            Dim objResponse As DataSet
            objResponse = FillDataSet(strSQL)

            If objResponse IsNot Nothing Then
                If objResponse.Tables(0).Rows.Count > 0 Then
                    Return CStr(objResponse.Tables(0).Rows(0).Item(0))
                End If

                Return Nothing
            End If

            Return Nothing
        Catch
            ' Error[32038]0=32038;1=%;
            Err.Raise(32038, , "[32038] " & strErrorResponse)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one request and blocks the calling thread until a flag ends the wait. The flags are
    ''' blnComplete or blnAborted, set by OnDataIn/ProcessResponse, or the watchdog. Callers must
    ''' set strRecordType and strPendingSQL first. The actual send happens in OnDataIn once the
    ''' challenge arrives. It returns blnComplete, so a type 00 error record yields False with
    ''' intReturn at -1.
    ''' </summary>
    Private Function PostRequest(Optional ByVal intInterval As Integer = 120000) As Boolean
        blnQueryTimeout = False

        tmrTCP.Interval = intInterval
        tmrTCP.Start()

        strErrorResponse = ""
        blnStart = True
        blnAborted = False
        blnComplete = False

        Try
            ' Disconnecting first means each request starts on a new connection, whose first
            ' incoming data is treated as the challenge.
            objIpport.Disconnect()
            objIpport.Connected = True
        Catch
            tmrTCP.Stop()
            strErrorResponse = "[45001] " & Err.Description

            Close()

            ' Error[34007]0=34007;1=%;
            Err.Raise(34007, , "[34007] " & strErrorResponse)
            Return False
        End Try

        blnQueryTimeout = False

        ' Polling once a second, so a finished reply may be noticed up to a second late.
        Do Until blnComplete Or blnAborted
            Threading.Thread.Sleep(1000)
            ' When the watchdog has fired, the connection is dropped and error 34008 is raised
            ' with the state flags as diagnostic text.
            If blnQueryTimeout Then
                blnQueryTimeout = False
                If objIpport.Connected Then
                    objIpport.Disconnect()
                End If

                Threading.Thread.Sleep(100)
                strErrorResponse = "Complete=" & blnComplete.ToString & " Aborted=" & blnAborted.ToString & " QueryTimeout=" & blnQueryTimeout.ToString & " RecordType=" & strRecordType & " "
                ' Error[34008]0=34008;1=%;
                Err.Raise(34008, , "[34008] " & strErrorResponse)
                Return False
            End If
        Loop

        tmrTCP.Stop()

        Return blnComplete
    End Function
    Private Sub OnTCPTimer(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
        tmrTCP.Stop()
        blnQueryTimeout = True
    End Sub

    Private Function GetChallengeResponse() As String
        ' A challenge that is not numeric, or is zero, is answered with twelve zeros.
        If IsNumeric(strChallenge) Then
            Dim lngChallenge As Long = CLng(strChallenge)

            If lngChallenge = 0 Then
                Return "000000000000"
            End If

            ' Mod binds tighter than Xor, so the challenge is first reduced below 930249781, then
            ' XORed with the callsign mask, then padded to 12 digits.
            Return Format(lngChallenge Mod 930249781 Xor lngMask, "000000000000")
        End If

        Return "000000000000"
    End Function
    Private Sub SendTextQuery()
        queTCP.Clear()
        ' The frame is a 2-character record type, a 7-digit payload length, the callsign padded to
        ' 12, a 12-digit challenge response, then the payload. Echoing "OK" as "AB" gives "08",
        ' "0000002", "AB" plus ten spaces, the response and "OK": 35 characters.
        Dim strOutbound As String = strRecordType & Format(strPendingSQL.Length, "0000000") & strCallsign.PadRight(12) & GetChallengeResponse() & strPendingSQL
        SendPacket(strOutbound)
    End Sub

    Private Function SendPacket(ByVal strBuffer As String) As Boolean
        Try
            objIpport.DataToSend = strBuffer
        Catch
            Return False
        End Try
        ' A partial send is recorded only in strErrorResponse; SendTextQuery ignores the Boolean
        ' result.
        Dim intSent As Integer = objIpport.BytesSent
        If intSent < strBuffer.Length Then
            strErrorResponse = "TCP/IP transmission failure " & intSent.ToString & "/" & strBuffer.Length.ToString
            Return False
        End If

        Return True
    End Function

    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs)
        ' Static locals keep the reassembly state between DataIn events and are reset when a
        ' challenge arrives.
        Static sbResponse As New System.Text.StringBuilder
        Static intExpectedLength As Integer
        Static intActualLength As Integer

        Dim strPacket As String = e.Text

        If (blnComplete = False) Or (blnAborted = True) Then    ' Ignore traffic from aborted transactions from prior TNC sessions
            If blnStart Then    ' First data received
                blnStart = False
                ' The whole first packet is the challenge text, and the query is sent straight
                ' back in reply.
                strChallenge = strPacket
                intExpectedLength = 0
                intActualLength = 0
                sbResponse.Length = 0

                Try
                    SendTextQuery()
                    ' Exit Sub keeps the challenge text out of the response buffer.
                    Exit Sub
                Catch
                    blnAborted = True
                    CloseTCPPort()
                End Try
            Else        ' Data after the first transfer
                If intExpectedLength = 0 Then
                    ' A reply starts with a 2-character type and a 7-digit payload length at
                    ' offset 2, so the full record is that length plus 9. For "080000002OK" that
                    ' gives 2 + 9 = 11.
                    If strPacket.Length >= 9 AndAlso IsNumeric(strPacket.Substring(2, 7)) Then  ' This is a valid first packet, so set expected length
                        intExpectedLength = CInt(strPacket.Substring(2, 7)) + 9
                    Else
                        strErrorResponse = "[45004] Format error in received record"
                        blnAborted = True
                        CloseTCPPort()
                    End If
                End If
            End If

            sbResponse.Append(strPacket)
            intActualLength = intActualLength + strPacket.Length

            ' On an overrun the record is not parsed; it is marked complete with an error text and
            ' the connection is dropped.
            If intActualLength > intExpectedLength Then
                blnComplete = True
                strErrorResponse = "[45005] Record length does not match record size field"
                CloseTCPPort()
            ElseIf intActualLength = intExpectedLength Then
                ' Only an exact length triggers parsing; a partial record waits for more DataIn
                ' events.
                ProcessResponse(sbResponse.ToString())
            End If
        End If
    End Sub

    Private Sub ProcessResponse(ByVal strResponse As String)
        Dim strRecType As String = strResponse.Substring(0, 2)

        Dim intRowIndex As Integer
        Dim aryColumns As String()
        Dim strRows As String()
        Dim strRow As String
        Select Case strRecType
            Case "00"
                ' For type 00, the text after the 9-character header is the server's error
                ' message. Aborting ends PostRequest's loop with a False result.
                strErrorResponse = "[45006] " & strResponse.Substring(9)
                blnReturn = False
                intReturn = -1
                blnAborted = True
            Case "02"
                intReturn = CInt(strResponse.Substring(9))
                blnComplete = True
            Case "03" ' Bad login
                intReturn = CInt(strResponse.Substring(9))
                blnComplete = True
            Case "04"
                aryRows.Clear()

                If strResponse.Length > 9 Then
                    ' Rows are separated by Chr(2) and fields by Chr(1); a type 04 reply with only
                    ' a header gives zero rows.
                    strRows = strResponse.Substring(9).Split(CChar(Chr(2)))
                    For Each strRow In strRows
                        aryColumns = strRow.Split(CChar(Chr(1)))
                        intRowIndex = intRowIndex + 1
                        aryRows.Add(aryColumns)
                    Next
                End If

                intReturn = aryRows.Count
                blnComplete = True
            Case "05"
                intReturn = CInt(strResponse.Substring(9))
                blnComplete = True
            Case "08"
                strReturn = strResponse.Substring(9)
                blnComplete = True
        End Select

        ' Every reply, including an unknown type, ends with Close, which disposes the port and
        ' sets blnAborted.
        Close()
    End Sub
    Private Sub CloseTCPPort()
        ' Unlike Close, this only disconnects and leaves the port object and blnAborted as they
        ' are.
        If objIpport.Connected Then
            objIpport.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Escapes text for single-quoted SQL literals with backslashes. "O'Brien" becomes "O\'Brien",
    ''' "a\b" becomes "a\\b", and characters Chr(145) through Chr(146) also become \'.
    ''' </summary>
    Public Function StringToSQL(ByVal strText As String) As String
        Dim sbResponse As New Text.StringBuilder
        Dim chrTemp As Char

        For Each chrTemp In strText
            If CStr(chrTemp) = "\" Then
                sbResponse.Append("\\")
            ElseIf chrTemp = "'"c Then
                sbResponse.Append("\'")
            ElseIf chrTemp >= Chr(145) And chrTemp <= Chr(146) Then
                sbResponse.Append("\'")
            Else
                sbResponse.Append(chrTemp)
            End If
        Next

        Return sbResponse.ToString
    End Function

End Class
