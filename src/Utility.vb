Namespace Global.Utility
    Public Class Util
        ''' <summary>
        ''' True only for text that Guid.TryParse accepts; Nothing or an empty string gives False.
        ''' </summary>
        Public Shared Function IsGuid(value As String) As Boolean
            Dim result As Guid
            Return Guid.TryParse(value, result)
        End Function
    End Class

    Public Class UtilityException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' source names the place that threw, such as "Belge.BelgeDogrula".
        ''' </summary>
        Public Sub New(message As String, source As String)
            MyBase.New(message)
            ' Overrides Exception.Source so a catcher can tell where the message came from.
            Me.Source = source
        End Sub
    End Class

    Public Class Aritmetik
        Private Shared ReadOnly _instance As New Aritmetik()
        Public Shared Function GetInstance() As Aritmetik
            Return _instance
        End Function
        ''' <summary>
        ''' Rounds to the kuruş, halves away from zero.
        ''' </summary>
        Public Function Yuvarla(value As Decimal) As Decimal
            ' Decimal rounding is exact: 20.005 gives 20.01, 1.245 gives 1.25 and -0.005 gives
            ' -0.01, where banker's rounding would give 20.00, 1.24 and 0.
            Return Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Function
    End Class

    Public Class Sabitler
        ''' <summary>
        ''' Converts what a DataRow holds. DBNull, Nothing or text that does not convert gives the
        ''' default. Text is read in the invariant culture.
        ''' </summary>
        Public Class Conv
            Private Shared Function Metin(value As Object) As String
                ' Nothing and DBNull become an empty string, which every parser below rejects, so
                ' each converter returns its default.
                If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
                ' Trim lets padded text parse. The invariant culture writes a Decimal column as
                ' 10.5 even under tr-TR, where the parsers would otherwise meet 10,5.
                Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
            End Function
            Public Shared Function CDate_(value As Object) As Date
                Dim result As Date
                ' When the parse fails, TryParse leaves Date.MinValue in result, and that is
                ' returned.
                Date.TryParse(Metin(value), CultureInfo.InvariantCulture, DateTimeStyles.None, result)
                Return result
            End Function
            Public Shared Function Cdec_(value As Object) As Decimal
                Dim result As Decimal
                ' NumberStyles.Float takes a sign, a point and an exponent but no thousands
                ' separator, so "1,000" fails and gives 0.
                Decimal.TryParse(Metin(value), NumberStyles.Float, CultureInfo.InvariantCulture, result)
                Return result
            End Function
            Public Shared Function Clng_(value As Object, Optional defaultValue As Long = 0) As Long
                Dim result As Long
                ' Integer style rejects a fraction, so "10.5" returns defaultValue rather than 10.
                If Long.TryParse(Metin(value), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
                Return defaultValue
            End Function
            Public Shared Function Cint_(value As Object, Optional defaultValue As Integer = 0) As Integer
                Dim result As Integer
                If Integer.TryParse(Metin(value), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
                Return defaultValue
            End Function
            ''' <summary>
            ''' Boolean text is tried first, then any number, where nonzero means True: "1" and "-2"
            ''' give True, "0.0" gives False and "yes" gives defaultValue.
            ''' </summary>
            Public Shared Function CBool_(value As Object, defaultValue As Boolean) As Boolean
                Dim text As String = Metin(value)
                Dim result As Boolean
                If Boolean.TryParse(text, result) Then Return result
                Dim number As Decimal
                If Decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number <> 0
                Return defaultValue
            End Function
        End Class
    End Class
End Namespace
