Imports System.IO

''' <summary>
''' A plain INI file of "[Section]" and "Key=Value" lines, read when created. A missing file,
''' section or key gives the default; writes are kept until Flush writes the file.
''' </summary>
Public Class INIFile

    Private strFilePath As String
    ''' <summary>
    ''' Section names and the keys within each are matched ignoring case, so "[Radio]" and "[RADIO]"
    ''' merge, and a later "port=" replaces the value of "Port".
    ''' </summary>
    Private dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal strPath As String)
        strFilePath = strPath
        ' A missing file leaves the dictionary empty, so every Get returns its default until
        ' something is written.
        If Not File.Exists(strFilePath) Then Exit Sub
        Dim strSection As String = ""
        For Each strLine As String In File.ReadAllLines(strFilePath)
            strLine = strLine.Trim
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                ' Lines before any header go under section "", which Flush writes back as "[]" and
                ' which is therefore read again under the same name.
                strSection = strLine.Substring(1, strLine.Length - 2)
            ElseIf strLine.IndexOf("=") > 0 Then
                ' Only the key is trimmed, so "Port = 8510" stores " 8510"; GetInteger still
                ' returns 8510 because Integer.TryParse allows surrounding spaces.
                WriteString(strSection, strLine.Substring(0, strLine.IndexOf("=")).Trim, strLine.Substring(strLine.IndexOf("=") + 1))
            End If
        Next
    End Sub

    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        SyncLock objINIFileLock
            If dicSections.ContainsKey(strSection) AndAlso dicSections(strSection).ContainsKey(strKey) Then
                Return dicSections(strSection)(strKey)
            End If
            Return strDefault
        End SyncLock
    End Function

    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Dim blnValue As Boolean
        ' An absent key gives "", which fails to parse, so the default returns; "True" and "false"
        ' parse, while "1" or "yes" give the default.
        If Boolean.TryParse(GetString(strSection, strKey, ""), blnValue) Then Return blnValue
        Return blnDefault
    End Function

    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Dim intValue As Integer
        If Integer.TryParse(GetString(strSection, strKey, ""), intValue) Then Return intValue
        Return intDefault
    End Function

    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        SyncLock objINIFileLock
            If Not dicSections.ContainsKey(strSection) Then
                dicSections.Add(strSection, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            End If
            dicSections(strSection)(strKey) = strValue
        End SyncLock
    End Sub

    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteString(strSection, strKey, intValue.ToString)
    End Sub

    Public Sub Flush()
        SyncLock objINIFileLock
            Dim sbdText As New System.Text.StringBuilder
            For Each strSection As String In dicSections.Keys
                sbdText.Append("[" & strSection & "]" & vbCrLf)
                For Each strKey As String In dicSections(strSection).Keys
                    sbdText.Append(strKey & "=" & dicSections(strSection)(strKey) & vbCrLf)
                Next
                sbdText.Append(vbCrLf)
            Next
            ' The whole file is replaced with the current sections, so any change made on disk
            ' since this object was created is overwritten.
            File.WriteAllText(strFilePath, sbdText.ToString)
        End SyncLock
    End Sub

End Class
