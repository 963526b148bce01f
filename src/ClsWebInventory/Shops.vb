Imports System.Globalization

Namespace ClsWebInventory

    ''' <summary>
    ''' Text is what the list shows and Value is what posts back. Both are strings, so day and year
    ''' numbers are kept as their decimal text.
    ''' </summary>
    Public Class DropDownListDate_Data
        Public Property Text As String
        Public Property Value As String
    End Class

    Public Class Shops

        ''' <summary>
        ''' Entries of the day, month and year lists. Values are the plain numbers; month names are
        ''' Thai for LangID 1 and English otherwise.
        ''' </summary>
        Public Class DropDownListDate

            ''' <summary>
            ''' Always gives 31 entries, 1 to 31, whatever the month. Text and Value are both the
            ''' number, so the list is the same for every LangID. A day such as 31 in February is
            ''' only caught when the chosen date is checked.
            ''' </summary>
            Shared Function Day(ByVal LangID As Integer) As List(Of DropDownListDate_Data)
                Dim items As New List(Of DropDownListDate_Data)
                For i As Integer = 1 To 31
                    items.Add(New DropDownListDate_Data With {.Text = i.ToString(), .Value = i.ToString()})
                Next
                Return items
            End Function

            Shared Function Month(ByVal LangID As Integer) As List(Of DropDownListDate_Data)
                ' MonthNames holds 13 entries, and the last one is empty for a 12-month calendar,
                ' so the loop reads only indexes 0 to 11. For i = 3 the entry is names(2), which
                ' is "March" for en-US, with Value "3".
                Dim names As String() = New CultureInfo(If(LangID = 1, "th-TH", "en-US")).DateTimeFormat.MonthNames
                Dim items As New List(Of DropDownListDate_Data)
                For i As Integer = 1 To 12
                    items.Add(New DropDownListDate_Data With {.Text = names(i - 1), .Value = i.ToString()})
                Next
                Return items
            End Function

            Shared Function Year(ByVal LangID As Integer, ByVal count As Integer) As List(Of DropDownListDate_Data)
                Dim items As New List(Of DropDownListDate_Data)
                ' Counts down from the current year to Now.Year - count inclusive, so the list has
                ' count + 1 entries, newest first. For year Y and count 2 it gives Y, Y-1 and Y-2.
                ' A negative count gives an empty list, because the loop never runs.
                For i As Integer = Now.Year To Now.Year - count Step -1
                    items.Add(New DropDownListDate_Data With {.Text = i.ToString(), .Value = i.ToString()})
                Next
                Return items
            End Function

        End Class

    End Class

End Namespace
