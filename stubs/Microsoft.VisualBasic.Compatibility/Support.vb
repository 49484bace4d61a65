' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6), which is not to
' be had here: only the members the program calls, with the behaviour of VB6.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ''' <summary>A copy of the array (VB6 assigned arrays by value).</summary>
        Public Function CopyArray(ByVal SourceArray As Array) As Array
            If SourceArray Is Nothing Then Return Nothing
            Return CType(SourceArray.Clone(), Array)
        End Function

        ''' <summary>
        ''' Format with VB6's pattern language: in a date pattern "m" is the month unless it follows an
        ''' hour ("n" is the minute); named formats such as "Long Time" are VB's own. A string that
        ''' reads as a date is formatted as that date.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As Object = "") As String
            Dim pattern As String = CStr(Style)
            If TypeOf Expression Is String AndAlso Not IsNumeric(Expression) AndAlso IsDate(Expression) Then
                Expression = CDate(Expression)
            End If
            If TypeOf Expression Is Date Then pattern = DatePattern(pattern)
            Return Strings.Format(Expression, pattern)
        End Function

        Private Function DatePattern(ByVal pattern As String) As String
            Dim result As New System.Text.StringBuilder()
            Dim afterHour As Boolean = False
            Dim i As Integer = 0
            While i < pattern.Length
                Dim c As Char = pattern(i)
                Dim run As Integer = 1
                While i + run < pattern.Length AndAlso Char.ToLowerInvariant(pattern(i + run)) = Char.ToLowerInvariant(c)
                    run += 1
                End While
                Dim token As String = pattern.Substring(i, run)
                Select Case Char.ToLowerInvariant(c)
                    Case "m"c
                        token = If(afterHour AndAlso run <= 2, token.ToLowerInvariant(), token.ToUpperInvariant())
                        afterHour = False
                    Case "n"c
                        token = New String("m"c, run)
                    Case "h"c
                        afterHour = True
                    Case "y"c, "d"c
                        token = token.ToLowerInvariant()
                        afterHour = False
                End Select
                result.Append(token)
                i += run
            End While
            Return result.ToString()
        End Function

    End Module

    ''' <summary>A string of a fixed length, padded with spaces.</summary>
    Public Class FixedLengthString
        Private ReadOnly m_length As Integer
        Private m_value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_length = MaxChars
            m_value = New String(" "c, MaxChars)
        End Sub

        Public Property Value() As String
            Get
                Return m_value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                m_value = If(value.Length >= m_length, value.Substring(0, m_length), value.PadRight(m_length))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_value
        End Function
    End Class

End Namespace
