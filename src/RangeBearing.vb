' Turns two Maidenhead grid-square locators into one text line with a UTC day-hour-minute stamp,
' the remote callsign, the distance and the initial true bearing. ComputeRangeAndBearing sends
' each locator through GridSquareToNMEA to get degree-and-minute text, parses that back to signed
' decimal degrees with NMEAToDecimal, and passes the numbers to RangeAndBearing for the
' great-circle math in nautical miles. The shared strDistanceUnits then picks the unit for the
' distance. Option Compare Text makes every string comparison and Select Case here
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Public Class RangeBearing
    ''' <summary>
    ''' Shared by all instances, so it must be set before any call. It must hold "Statute Miles",
    ''' "Nautical Miles" or "Kilometers", in any letter case; any other value leaves the distance
    ''' part of the result empty.
    ''' </summary>
    Public Shared strDistanceUnits As String
    
    Public Function ComputeRangeAndBearing(ByVal strLocalGS As String, ByVal strRemoteGS As String) As String
        Dim strRange As String
        Dim dblRange As Double
        Dim dblBearing As Double
        Dim strLocalLongPos As String
        Dim strLocalLatPos As String
        Dim strRemoteLongPos As String
        Dim strRemoteLatPos As String
        Dim dblRemoteLong As Double
        Dim dblRemoteLat As Double
        Dim dblLocalLong As Double
        Dim dblLocalLat As Double
        
        If strLocalGS = "" Then Return ""
        If strRemoteGS = "" Then Return ""
        ' Identical locators return early with "Local" in place of a distance and bearing.
        If strLocalGS.ToUpper = strRemoteGS.ToUpper Then Return Format(Date.UtcNow, "ddHHmmZ : ") & Globals.objWINMOR.RemoteCallsign & " - Local"

        'Convert Grid Squares to Lat/Long
        Call Me.GridSquareToNMEA(strLocalGS, strLocalLatPos, strLocalLongPos)
        Call Me.GridSquareToNMEA(strRemoteGS, strRemoteLatPos, strRemoteLongPos)
        dblRemoteLat = Me.NMEAToDecimal(strRemoteLatPos)
        dblRemoteLong = Me.NMEAToDecimal(strRemoteLongPos)
        dblLocalLat = Me.NMEAToDecimal(strLocalLatPos)
        dblLocalLong = Me.NMEAToDecimal(strLocalLongPos)

        Call Me.RangeAndBearing(dblRange, dblBearing, dblLocalLat, dblLocalLong, dblRemoteLat, dblRemoteLong)

        strRange = Nothing

        Select Case strDistanceUnits
            Case "Statute Miles"
                ' Scales the nautical-mile range and rounds it to whole units, e.g. 100 NM becomes
                ' "115SM" here or "185KM" below.
                strRange = Format(1.15 * dblRange, "####0") & "SM"
            Case "Nautical Miles"
                strRange = Format(dblRange, "####0") & "NM"
            Case "Kilometers"
                strRange = Format(1.85 * dblRange, "####0") & "KM"
        End Select

        ' The "000" format pads the bearing to three digits after rounding, e.g. 5.6 becomes
        ' "006T".
        Return (Format(Date.UtcNow, "ddHHmmZ : ") & Globals.objWINMOR.RemoteCallsign & " - " & strRange & " " & Format(dblBearing, "000") & "T")

    End Function

    Private Sub GridSquareToNMEA(ByVal strGridSquare As String, ByRef strLatitude As String, ByRef strLongitude As String)
        Dim dblLat As Double
        Dim dblLong As Double
        Dim intTemp As Integer
        Dim decTemp As Double
        Dim strTemp As String
        Dim strChar As String

        strTemp = strGridSquare.Trim.ToUpper
        strChar = "ABCDEFGHIJKLMNOPQRSTUVWX"

        ' Latitude is -90 plus 10 degrees per field letter plus 1 degree per square digit. For
        ' "FN42", N is index 13, so -100 + 140 + 2 = 42.
        dblLat = -100 + 10 * (1 + strChar.IndexOf(strTemp.Substring(1, 1))) + CInt(strTemp.Substring(3, 1))

        ' Both branches work out to 20*(index+1) - 200 + 2*digit. For "FN42", F is index 5, so
        ' -200 + 120 + 8 = -72.
        If strChar.IndexOf(strTemp.Substring(0, 1)) < 9 Then
            dblLong = -200 + 20 * (1 + strChar.IndexOf(strTemp.Substring(0, 1))) + 2 * CInt(strTemp.Substring(2, 1))
        Else
            dblLong = 20 * (1 + strChar.IndexOf(strTemp.Substring(0, 1))) - 200 + 2 * CInt(strTemp.Substring(2, 1))
        End If

        ' Any length other than six moves the point to the square's centre, half the 1-by-2 degree
        ' square, so "FN42" gives 42.5 and -71.
        If strTemp.Length <> 6 Then
            dblLat = dblLat + 0.5
            dblLong = dblLong + 1
        Else
            On Error Resume Next
            ' Subsquare letters add 2.5 minutes of latitude or 5 minutes of longitude each, minus
            ' half a step to reach the centre. A letter outside A-X has index -1 and adds only
            ' that negative half-step.
            dblLat = dblLat + (2.5 * (1 + strChar.IndexOf(strTemp.Substring(5, 1))) - 1.25) / 60
            dblLong = dblLong + (-2.5 + 5 * (1 + strChar.IndexOf(strTemp.Substring(4, 1)))) / 60
        End If

        ' Splits the magnitude into whole degrees and decimal minutes, so 42.5 becomes "4230.00N"
        ' and -71 becomes "07100.00W", the fixed widths NMEAToDecimal relies on.
        If dblLat < 0 Then
            intTemp = CInt(System.Math.Floor(-dblLat))
            decTemp = -(dblLat + intTemp)
            strLatitude = Format(intTemp, "00") & Format(60 * decTemp, "00.00") & "S"
        Else
            intTemp = CInt(System.Math.Floor(dblLat))
            decTemp = dblLat - intTemp
            strLatitude = Format(intTemp, "00") & Format(60 * decTemp, "00.00") & "N"
        End If

        If dblLong < 0 Then
            intTemp = CInt(System.Math.Floor(-dblLong))
            decTemp = -(dblLong + intTemp)
            strLongitude = Format(intTemp, "000") & Format(60 * decTemp, "00.00") & "W"
        Else
            intTemp = CInt(System.Math.Floor(dblLong))
            decTemp = dblLong - intTemp
            strLongitude = Format(intTemp, "000") & Format(60 * decTemp, "00.00") & "E"
        End If

    End Sub

    Private Function NMEAToDecimal(ByVal strLatitudeLongitude As String) As Double
        Dim strDirection As String

        Try
            ' The last character picks the hemisphere and the sign. Any other letter, or a string
            ' too short for the substrings, returns 0.
            strDirection = strLatitudeLongitude.Substring(strLatitudeLongitude.Length - 1, 1)

            Select Case strDirection
                Case "N"
                    Return (Val(strLatitudeLongitude.Substring(0, 2)) + Val(strLatitudeLongitude.Substring(2, 5)) / 60)
                Case "S"
                    Return -1 * (Val(strLatitudeLongitude.Substring(0, 2)) + Val(strLatitudeLongitude.Substring(2, 5)) / 60)
                Case "E"
                    Return (Val(strLatitudeLongitude.Substring(0, 3)) + Val(strLatitudeLongitude.Substring(3, 5)) / 60)
                Case "W"
                    Return -1 * (Val(strLatitudeLongitude.Substring(0, 3)) + Val(strLatitudeLongitude.Substring(3, 5)) / 60)
                Case Else
                    Return 0
            End Select
        Catch
            Return 0
        End Try

    End Function

    Private Sub RangeAndBearing(ByRef dblRange As Double, ByRef dblBearing As Double, ByVal dblFromLatitude As Double, ByVal dblFromLongitude As Double, ByVal dblToLatitude As Double, ByVal dblToLongitude As Double)
        Dim distTemp As Double
        Dim angleToNorth As Double
        Dim unitConv As Double
        Dim dy As Double

        ' Equals 60 nautical miles per degree times 180/pi, so the range comes out in nautical
        ' miles.
        Const earthRadiusNM As Double = 3437.7467707849396

        Try
            ' Wraps the longitude difference into -180..180 so the shorter way round is used.
            dy = dblToLongitude - dblFromLongitude
            If (dy < -180) Then
                dy = dy + 360
            ElseIf (dy > 180) Then
                dy = dy - 360
            End If


            unitConv = System.Math.PI / 180

            ' Spherical law of cosines: distTemp is the cosine of the central angle between the
            ' points.
            distTemp = System.Math.Sin(dblFromLatitude * unitConv) * System.Math.Sin(dblToLatitude * unitConv) + System.Math.Cos(dblFromLatitude * unitConv) * System.Math.Cos(dblToLatitude * unitConv) * System.Math.Cos(dy * unitConv)

            If distTemp > 0 Then
                dblRange = earthRadiusNM * System.Math.Atan(System.Math.Sqrt(1 - distTemp ^ 2) / distTemp)
            Else
                ' For a non-positive cosine the angle is past 90 degrees, and atan alone would
                ' fold it back. This rebuilds it as 180 minus atan(sin/-cos) in degrees, at 60 NM
                ' per degree.
                dblRange = 60 * (90 + (180 / System.Math.PI) * (System.Math.PI / 2 - System.Math.Atan(System.Math.Sqrt(1 - distTemp ^ 2) / -distTemp)))
            End If

            angleToNorth = System.Math.Cos(dblFromLatitude * unitConv) * System.Math.Tan(dblToLatitude * unitConv) - System.Math.Sin(dblFromLatitude * unitConv) * System.Math.Cos(dy * unitConv)
            ' Atan2 gives -180..180 degrees clockwise from true north. For example, from (0,0) to
            ' (0,10) angleToNorth is 0 and the bearing is 90.
            dblBearing = (180 / System.Math.PI) * System.Math.Atan2(System.Math.Sin(dy * unitConv), angleToNorth)

            If (dblBearing < 0) Then dblBearing = 360 + dblBearing

        Catch
            ' A range of -1 marks a failed computation.
            dblRange = -1
            dblBearing = 0
        End Try

    End Sub

    Private Function LatitudeOrLongitudeToDecimal(ByVal strValue As String) As Double
        Dim strDirection As String

        Try
            ' Reads 2 or 3 degree digits, skips the next character, then takes five minute
            ' characters. For example, "42 30.00N" gives 42.5.
            strDirection = Right(strValue, 1)

            Select Case strDirection
                Case "N"
                    Return (Val(Left(strValue, 2)) + Val(strValue.Substring(3, 5)) / 60)
                Case "S"
                    Return (-1 * (Val(Left(strValue, 2)) + Val(strValue.Substring(3, 5)) / 60))
                Case "E"
                    Return (Val(Left(strValue, 3)) + Val(strValue.Substring(4, 5)) / 60)
                Case "W"
                    Return (-1 * (Val(Left(strValue, 3)) + Val(strValue.Substring(4, 5)) / 60))
                Case Else
                    Return 0
            End Select
        Catch
            Return 0
        End Try

    End Function

End Class
