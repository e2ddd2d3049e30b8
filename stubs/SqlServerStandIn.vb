' Stand-in for SQL Server and the ERP database, which these machines lack. An ADO.NET provider
' whose connections are SQLite connections to the file in the connection string ("Data Source=…").
' Its commands accept the two T-SQL forms the project sends and SQLite lacks: "EXEC NAME @ID=n" runs
' as "SELECT * FROM NAME WHERE ID=n", and a "[dbo]." prefix is dropped. Nothing else is rewritten.
' The tables and the views named after the procedures are in schema.sql beside this file.

Public Class SqlServerStandInFactory
    Inherits DbProviderFactory
    Public Shared ReadOnly Instance As New SqlServerStandInFactory()
    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function
End Class

Public Class StandInConnection
    Inherits SqliteConnection
    Private Shared ReadOnly Birler As String() = {"", "bir", "iki", "üç", "dört", "beş", "altı", "yedi", "sekiz", "dokuz"}
    Private Shared ReadOnly Onlar As String() = {"", "on", "yirmi", "otuz", "kırk", "elli", "altmış", "yetmiş", "seksen", "doksan"}
    Private Shared ReadOnly Basamaklar As String() = {"", "bin", "milyon", "milyar", "trilyon"}
    ''' <summary>
    ''' Registers the database's RAKAMYAZIYA(amount, x, currency) function. Its other two arguments go unused.
    ''' </summary>
    Public Overrides Sub Open()
        MyBase.Open()
        CreateFunction(Of Double, Object, Object, String)("RAKAMYAZIYA", Function(tutar, x, doviz) RakamYaziya(tutar))
    End Sub
    Public Overrides Function CreateCommand() As SqliteCommand
        Return New StandInCommand With {.Connection = Me}
    End Function
    ''' <summary>
    ''' The amount in Turkish words, the lira part and then the kuruş part: 81.5 gives
    ''' "seksen bir lira elli kuruş".
    ''' </summary>
    Private Shared Function RakamYaziya(tutar As Double) As String
        Dim kurus As Long = CLng(Math.Round(CDec(tutar) * 100, MidpointRounding.AwayFromZero))
        Dim lira As String = Yaziyla(kurus \ 100)
        Return If(lira = "", "sıfır", lira) & " lira" & If(kurus Mod 100 = 0, "", " " & Yaziyla(kurus Mod 100) & " kuruş")
    End Function
    Private Shared Function Yaziyla(sayi As Long) As String
        Dim kelimeler As New List(Of String)
        For basamak = Basamaklar.Length - 1 To 0 Step -1
            Dim grup As Integer = CInt(sayi \ CLng(1000 ^ basamak) Mod 1000)
            If grup = 0 Then Continue For
            ' One thousand is "bin", not "bir bin"; one hundred is "yüz", not "bir yüz".
            If grup > 1 OrElse basamak <> 1 Then
                If grup \ 100 > 1 Then kelimeler.Add(Birler(grup \ 100))
                If grup >= 100 Then kelimeler.Add("yüz")
                kelimeler.Add(Onlar(grup \ 10 Mod 10))
                kelimeler.Add(Birler(grup Mod 10))
            End If
            kelimeler.Add(Basamaklar(basamak))
        Next
        Return String.Join(" ", kelimeler.Where(Function(k) k <> ""))
    End Function
End Class

Public Class StandInCommand
    Inherits SqliteCommand
    Public Overrides Property CommandText As String
        Get
            Return MyBase.CommandText
        End Get
        Set(value As String)
            MyBase.CommandText = Regex.Replace(value.Replace("[dbo].", ""), "^\s*EXEC\s+(\w+)\s+@(\w+)\s*=\s*(\S+)\s*$", "SELECT * FROM $1 WHERE $2=$3", RegexOptions.IgnoreCase)
        End Set
    End Property
End Class
