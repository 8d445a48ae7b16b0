Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions

Namespace Windows.Forms

    ''' <summary>
    ''' Checks the text of each added control whenever it changes and raises ControlValidated with
    ''' the result.
    ''' </summary>
    Public Class FormValidator
        Public Event ControlValidated(ByVal sender As Control, ByVal isValid As Boolean)

        ''' <summary>
        ''' Holds one rule per control, looked up by Check each time the text changes.
        ''' </summary>
        Private ReadOnly mRules As New Dictionary(Of Control, Func(Of String, Boolean))
        ''' <summary>
        ''' Holds each control's latest result, which Check writes and the query methods read.
        ''' </summary>
        Private ReadOnly mValid As New Dictionary(Of Control, Boolean)

        ''' <summary>A number from minValue to maxValue with at most the given decimal places.</summary>
        Public Sub AddDouble(ByVal c As Control, ByVal value As Double, ByVal maxValue As Double, ByVal minValue As Double, _
                             ByVal decimals As Integer, ByVal allowEmpty As Boolean, ByVal allowNegative As Boolean)
            Add(c, value.ToString(CultureInfo.CurrentCulture), _
                Function(t)
                    Dim s As String = t.Trim()
                    ' Text that trims to blank passes only when allowEmpty is set.
                    If s = "" Then Return allowEmpty
                    Dim d As Double
                    If Not Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return False
                    Dim sep As Integer = s.IndexOf(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    ' Decimals are counted from the separator to the end of the text. With "." as
                    ' separator, "1.234" has its separator at index 1 in five characters, so 3
                    ' decimals, and decimals = 2 rejects it.
                    If sep >= 0 AndAlso s.Length - sep - 1 > decimals Then Return False
                    ' When allowNegative is False, d >= 0 is required as well as minValue.
                    Return d >= minValue AndAlso d <= maxValue AndAlso (allowNegative OrElse d >= 0)
                End Function)
        End Sub

        ''' <summary>A dotted IPv4 address.</summary>
        Public Sub AddIPAddress(ByVal c As Control, ByVal value As String)
            Add(c, value, Function(t)
                              Dim ip As IPAddress = Nothing
                              ' IPAddress.TryParse also accepts short forms such as "10.1", so
                              ' four dotted parts are required as well. IPv6 text has no dots and
                              ' fails.
                              Return t.Split("."c).Length = 4 AndAlso IPAddress.TryParse(t, ip)
                          End Function)
        End Sub

        ''' <summary>Text matching pattern; empty text is valid only when not required.</summary>
        Public Sub AddCustomRegEx(ByVal c As Control, ByVal pattern As String, ByVal message As String, ByVal required As Boolean)
            ' Regex.IsMatch finds a match anywhere in the text unless the pattern itself is
            ' anchored. The control's current text stays as its value.
            Add(c, c.Text, Function(t) If(t = "", Not required, Regex.IsMatch(t, pattern)))
        End Sub

        Public Function IsControlValid(ByVal c As Control) As Boolean
            ' Throws KeyNotFoundException for a control that was never added.
            Return mValid(c)
        End Function

        Public Function AllControlsAreValid() As Boolean
            ' Returns True when no control has been added.
            Return Not mValid.ContainsValue(False)
        End Function

        Private Sub Add(ByVal c As Control, ByVal value As String, ByVal rule As Func(Of String, Boolean))
            mRules(c) = rule
            ' The text is set before the handler is attached, so this assignment does not run
            ' Check through TextChanged. The explicit Check below then records a result even when
            ' the text did not change.
            c.Text = value
            Check(c, EventArgs.Empty)
            AddHandler c.TextChanged, AddressOf Check
        End Sub

        Private Sub Check(ByVal sender As Object, ByVal e As EventArgs)
            Dim c As Control = DirectCast(sender, Control)
            mValid(c) = mRules(c)(c.Text)
            ' Raised on every check, valid or not, so a listener can show or clear a mark for the
            ' control.
            RaiseEvent ControlValidated(c, mValid(c))
        End Sub
    End Class

End Namespace
