Imports System
Imports System.Drawing
Imports System.Data.SqlTypes
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls


Public Class Formatting

    ''' <summary>
    ''' The IIf result is an Object, and Nothing converted to Integer is 0. So zero and negative
    ''' values return 0 and positive values pass through, e.g. -5 gives 0.
    ''' </summary>
    Public Shared Function NullInt(ByVal val As Integer) As Integer
        Return IIf(val > 0, val, Nothing)
    End Function

    ''' <summary>
    ''' An empty or Nothing string returns Nothing, and the next overload returns the given fallback
    ''' instead.
    ''' </summary>
    Public Shared Function NullString(ByVal val As String) As String
        Return IIf(val <> "", val, Nothing)
    End Function

    Public Shared Function NullString(ByVal val As String, ByVal retVal As String) As String
        Return IIf(val <> "", val, retVal)
    End Function

    ''' <summary>
    ''' Text that IsDate rejects yields the fixed 1/1/1900 value, which FormatDate treats as no
    ''' date.
    ''' </summary>
    Public Shared Function NullDate(ByVal val As String) As DateTime
        If Not IsDate(val) Then
            Return "1/1/1900"
        Else
            Return Convert.ToDateTime(val)
        End If
    End Function

    ''' <summary>
    ''' A valid date is shifted by addDays, which may be negative. Invalid text still gives the
    ''' fixed value with no shift.
    ''' </summary>
    Public Shared Function NullDate(ByVal val As String, ByVal addDays As Integer) As DateTime
        If Not IsDate(val) Then
            Return "1/1/1900"
        Else
            Return Convert.ToDateTime(val).AddDays(addDays)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for the top row, for no selection, and for any value "0". This matches the
    ''' blank "0" row that the Bindings methods insert on top.
    ''' </summary>
    Public Shared Function NullDdl(ByVal val As DropDownList) As String
        If val.SelectedIndex <= 0 OrElse val.SelectedItem.Value = "0" Then
            Return Nothing
        Else
            Return val.SelectedItem.Value
        End If
    End Function

    ''' <summary>
    ''' Returns the fallback unless a row below the first is selected and its value is numeric.
    ''' </summary>
    Public Shared Function NullDdl(ByVal ddl As DropDownList, ByVal nullReturnVal As String) As String
        Dim retVal As String = nullReturnVal
        If ddl.SelectedIndex > 0 Then
            If IsNumeric(ddl.SelectedItem.Value) Then retVal = ddl.SelectedItem.Value
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' A limit of 0 or less returns the input unchanged. The "..." is added after the cut, so the
    ''' result can be up to three characters longer than the limit.
    ''' </summary>
    Public Shared Function Truncate(ByVal input As String, ByVal characterLimit As Integer) As String
        Dim output As String = input
        ' Check if the string is longer than the allowed amount  
        ' otherwise do nothing 
        If output.Length > characterLimit And characterLimit > 0 Then
            ' cut the string down to the maximum number of characters 
            output = output.Substring(0, characterLimit)
            ' Check if the character right after the truncate point was a space 
            ' if not, we are in the middle of a word and need to cut out the rest of it 

            If input.Substring(output.Length, 1) <> " " Then
                ' For "Alpha Beta Gamma" with limit 8, the kept part is "Alpha Be" and the next
                ' character "t" is not a space. It cuts back to the space at 5 and returns
                ' "Alpha...". With no space in the kept part, the cut stays mid-word.
                Dim LastSpace As Int32 = output.LastIndexOf(" ")

                ' if we found a space then, cut back to that space 
                If LastSpace <> -1 Then
                    output = output.Substring(0, LastSpace)
                End If
            End If
            output = output + "..."
        End If
        Return output
    End Function

    ''' <summary>
    ''' Nothing or empty input returns the output text, which defaults to "N/A".
    ''' </summary>
    Function ConvertEmpty(ByVal input As String, Optional ByVal output As String = "N/A") As String
        Dim ret As String = input
        If input Is Nothing Or input = "" Then ret = output
        Return ret
    End Function

    ''' <summary>
    ''' Non-numeric input is formatted as 0. Any "$" from the "c" format is removed and a single "$"
    ''' is put in front of the result.
    ''' </summary>
    Public Shared Function FormatCurrency(ByVal oMoney As String) As String
        Dim amount As Double = 0
        If IsNumeric(oMoney) Then amount = Convert.ToDouble(oMoney)
        Dim amountText As String = String.Format("{0:c}", amount).Replace("$", "")
        Return "$" & amountText
    End Function

    ''' <summary>
    ''' True only when the named query string key is present and its value is non-empty and numeric.
    ''' </summary>
    Public Shared Function IsValidQuerystring(ByVal query As String) As Boolean
        Dim retVal As Boolean = False
        If Not Current.Request.QueryString(query) Is Nothing Then
            Dim raw As String = Current.Request.QueryString(query).ToString
            If Not raw Is Nothing AndAlso (raw.Length > 0 And IsNumeric(raw)) Then
                retVal = True
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Spaces are replaced first, then every character other than letters, digits, "-", "_" and the
    ''' replacement is dropped. So "My Co. #1" becomes "My_Co._#1" and then "My_Co_1".
    ''' </summary>
    Public Shared Function ConvertToAlphNum(ByVal str As String, Optional ByVal replacespacewithchar As String = "_")
        Dim sourceStr As String = "-_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789" & replacespacewithchar
        Dim retVal As String = ""
        str = str.Replace(" ", replacespacewithchar)
        Dim i As Integer = 0
        For i = 0 To str.Length - 1
            If sourceStr.IndexOf(str.Chars(i)) > -1 Then
                retVal += str.Chars(i)
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the replacement for non-dates and for the exact text "1/1/1900" that NullDate uses
    ''' for missing dates. Otherwise it formats with the pattern, which by default gives month
    ''' abbreviation, day, year and 12-hour time.
    ''' </summary>
    Public Shared Function FormatDate(ByVal val As String, ByVal replacement As String, Optional ByVal format As String = "MMM d, yyyy h:mm tt") As String
        Dim str As Object = replacement
        If IsDate(val) AndAlso val <> "1/1/1900" Then
            str = Convert.ToDateTime(val).ToString(format)
        End If
        Return str
    End Function

End Class
