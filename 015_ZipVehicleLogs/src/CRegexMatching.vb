Imports System.Text.RegularExpressions

''' <summary>
''' Splits a line of a tool's output into the groups of one of its regular expressions.
''' </summary>
Public Class CRegexMatching

    Public Enum TRegexpType
        ''' <summary>
        ''' A file line of "7z l": date (group 1: year 2, month 4, day 6), time (group 7: hours 8,
        ''' minutes 9, seconds 10), attributes 11, size 12, path 13; the compressed size between
        ''' size and path is left out, and may be blank.
        ''' </summary>
        Regex_LogFile
    End Enum

    Private Shared ReadOnly s_LogFileRegex As New Regex("^((\d{4})([-/.])(\d{2})([-/.])(\d{2}))\s+((\d{2}):(\d{2}):(\d{2}))\s+([.A-Z]{5})\s+(\d+)\s+(?:\d+\s+)?(\S.*)$")

    Dim m_OutputFolder As String

    ''' <summary>
    ''' The folder where the caller keeps the files it writes from the matches.
    ''' </summary>
    Public Sub setOutputFolder(ByVal folder As String)
        m_OutputFolder = folder
    End Sub

    ''' <summary>
    ''' True when the line matches; matches then holds the whole line at 0 and each group at its
    ''' number. Otherwise matches is left as it was.
    ''' </summary>
    Public Function splitRegex(ByVal regexType As TRegexpType, ByVal line As String, ByRef matches() As String) As Boolean
        If line Is Nothing Then Return False

        Dim m As Match = s_LogFileRegex.Match(line)
        If Not m.Success Then Return False

        matches = (From g As Group In m.Groups Select g.Value).ToArray()
        Return True
    End Function
End Class
