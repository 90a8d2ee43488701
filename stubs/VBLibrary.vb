' Stand-in for VBLibrary, the VB6-migration runtime that the library imports and that is not to be
' had here. It has only the members that the library calls, and hands the work on to
' Microsoft.VisualBasic.

Namespace VBLibrary

    ''' <summary>Names the VB6 class, by its ProgId, that a migrated class stands for.</summary>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class VB6ObjectAttribute
        Inherits Attribute

        Public ReadOnly ProgId As String

        Public Sub New(ByVal pProgId As String)
            ProgId = pProgId
        End Sub
    End Class

    Public Class VB6Methods

        ''' <summary>
        ''' VB6's Format. A Date, or a string that IsDate accepts, is formatted as a date with VB6's
        ''' letters: h is the 24-hour clock, and m is the minute right after h, elsewhere the month.
        ''' The callers' formats use no weeks, so DayOfWeek and WeekOfYear change nothing.
        ''' </summary>
        Public Shared Function Format6(ByVal Expression As Object, ByVal Style As String, _
                                       ByVal DayOfWeek As FirstDayOfWeek, ByVal WeekOfYear As FirstWeekOfYear) As String
            If TypeOf Expression Is Date OrElse (TypeOf Expression Is String AndAlso IsDate(Expression)) Then
                Dim Previous As String = ""
                Style = Regex.Replace(Style, "([a-zA-Z])\1*", _
                    Function(Token As Match)
                        Dim Letters As String = Token.Value
                        If Letters.StartsWith("h") Then
                            Letters = Letters.ToUpper()
                        ElseIf Letters.StartsWith("m") AndAlso Not Previous.StartsWith("H") Then
                            Letters = Letters.ToUpper()
                        End If
                        Previous = Letters
                        Return Letters
                    End Function)
                Return Strings.Format(CDate(Expression), Style)
            End If
            Return Strings.Format(Expression, Style)
        End Function

        Public Shared Function Len6(ByVal Expression As String) As Integer
            Return Len(Expression)
        End Function

        ''' <summary>
        ''' VB6 let waiting window messages run here. This library runs no window message loop, so
        ''' there is nothing to let run.
        ''' </summary>
        Public Shared Sub DoEvents6()
        End Sub

    End Class

    Public Class VB6VariantMethods

        Public Shared Function DateDiff6(ByVal Interval As String, ByVal Date1 As Object, ByVal Date2 As Object, _
                                         ByVal DayOfWeek As FirstDayOfWeek, ByVal WeekOfYear As FirstWeekOfYear) As Long
            Return DateAndTime.DateDiff(Interval, Date1, Date2, DayOfWeek, WeekOfYear)
        End Function

    End Class

End Namespace
