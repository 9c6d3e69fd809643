Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class classUtiles
    ''' <summary>
    ''' Feet and inches as decimal feet with two decimals: "12'6""" and "12' 6" give "12.50", "6""" gives "0.50",
    ''' "3' 4 1/2""" gives "3.38", "-2'6""" gives "-2.50"; a plain number is taken as feet. Other text throws.
    ''' </summary>
    Public Shared Function ConvertFeetAndInchesToDecimalFeet(text As String) As String
        Dim m As Match = Regex.Match(text.Trim(), "^(-)?\s*(?:(\d+(?:\.\d*)?)\s*')?\s*(?:(\d+(?:\.\d*)?)(?:\s+(\d+)/(\d+))?\s*""?)?$")
        If Not m.Success OrElse text.Trim().Trim("-"c).Length = 0 Then Throw New FormatException("Not feet and inches: " & text)
        Dim feet As Double = If(m.Groups(2).Success, Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), 0)
        Dim inches As Double = If(m.Groups(3).Success, Double.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture), 0)
        If m.Groups(4).Success Then inches += Double.Parse(m.Groups(4).Value, CultureInfo.InvariantCulture) / Double.Parse(m.Groups(5).Value, CultureInfo.InvariantCulture)
        ' a number with no foot or inch mark is feet
        If Not m.Groups(2).Success AndAlso Not text.Contains("""") Then
            feet = inches
            inches = 0
        End If
        Dim value As Double = feet + inches / 12
        If m.Groups(1).Success Then value = -value
        Return value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function
End Class
