' Stand-in for the maker's assembly Sydadex.Shared (not served by any registry): Log, Stringhe,
' DateFunction and the IsNullOrEmpty extension, with the members that Sydadex.Anag calls.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Sydadex.Shared

    ''' <summary>Writes log lines to the file named by FilePath, or to the trace listeners when it is empty.</summary>
    Public NotInheritable Class Log

        Public Enum LevelType
            Debug
            DebugInfo
            Info
            Information
            Informational
            Log
            Errors
        End Enum

        Public Enum LoggerType
            [Default]
            All
            Application
            Both
            BROKER
            DATABASE
            DB
            Exception
            File
            Tech
            UserEvents
        End Enum

        Private Shared ReadOnly _Lock As New Object

        ''' <summary>The log file; lines are appended to it.</summary>
        Public Shared Property FilePath As String

        Private Shared Sub Write(Level As LevelType, Logger As LoggerType, Text As String)
            Dim Line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} {3}", Date.Now, Level, Logger, Text)
            SyncLock _Lock
                If String.IsNullOrEmpty(FilePath) Then
                    Trace.WriteLine(Line)
                Else
                    File.AppendAllText(FilePath, Line & Environment.NewLine)
                End If
            End SyncLock
        End Sub

        Public Shared Sub WriteLog(Level As LevelType, Optional Logger As LoggerType = LoggerType.Default, Optional Message As String = Nothing,
                                   Optional ex As Exception = Nothing, Optional Source As String = Nothing)
            Write(Level, Logger, String.Join(" ", {Source, Message, ex?.ToString}.Where(Function(S) Not String.IsNullOrEmpty(S))))
        End Sub

        ''' <summary>Logs a stored procedure call with each parameter name and value.</summary>
        Public Shared Sub WriteSPLog(Level As LevelType, Optional Logger As LoggerType = LoggerType.Default, Optional Description As String = Nothing,
                                     Optional ParamNames As String() = Nothing, Optional ParamValues As Object() = Nothing, Optional ex As Exception = Nothing)
            Dim SB As New StringBuilder(Description)
            For i As Integer = 0 To If(ParamNames Is Nothing, -1, ParamNames.Length - 1)
                Dim Value As Object = If(ParamValues IsNot Nothing AndAlso i < ParamValues.Length, ParamValues(i), Nothing)
                SB.AppendFormat(" {0}='{1}'", ParamNames(i), If(Value Is Nothing OrElse IsDBNull(Value), "NULL", Value))
            Next
            If ex IsNot Nothing Then SB.Append(" ").Append(ex.ToString)
            Write(Level, Logger, SB.ToString)
        End Sub

    End Class

    Public NotInheritable Class Stringhe

        Private Shared ReadOnly _EMail As New Regex("^[^@\s]+@[^@\s]+\.[^@\s]+$")

        ''' <summary>An empty address is OK unless it is required.</summary>
        Public Shared Function EMailAddressISOK(Address As String, Required As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(Address) Then Return Not Required
            Return _EMail.IsMatch(Address.Trim)
        End Function

        ''' <summary>An Italian partita IVA: 11 digits, the last one the check digit.</summary>
        Public Shared Function IsVatNumberOK(PartitaIVA As String) As Boolean
            If PartitaIVA Is Nothing OrElse Not Regex.IsMatch(PartitaIVA, "^[0-9]{11}$") Then Return False
            Dim Sum As Integer = 0
            For i As Integer = 0 To 9
                Dim D As Integer = AscW(PartitaIVA(i)) - 48
                If i Mod 2 = 1 Then D = If(D * 2 > 9, D * 2 - 9, D * 2)
                Sum += D
            Next
            Return (10 - Sum Mod 10) Mod 10 = AscW(PartitaIVA(10)) - 48
        End Function

        ''' <summary>An Italian codice fiscale: 16 characters with its check character, or 11 digits as a partita IVA.</summary>
        Public Shared Function IsFiscalCodeOK(CodiceFiscale As String) As Boolean
            If CodiceFiscale Is Nothing Then Return False
            Dim CF As String = CodiceFiscale.Trim.ToUpperInvariant
            If CF.Length = 11 Then Return IsVatNumberOK(CF)
            If Not Regex.IsMatch(CF, "^[A-Z0-9]{15}[A-Z]$") Then Return False
            ' Values of the characters in odd positions (1st, 3rd, ...), for 0-9 and A-Z alike.
            Dim Odd As Integer() = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
            Dim Sum As Integer = 0
            For i As Integer = 0 To 14
                Dim C As Char = CF(i)
                Dim N As Integer = If(Char.IsDigit(C), AscW(C) - 48, AscW(C) - 65)
                Sum += If(i Mod 2 = 0, Odd(N), N)
            Next
            Return ChrW(65 + Sum Mod 26) = CF(15)
        End Function

        ''' <summary>Text XOR-ed with the key's bytes, as Base64; Decode with the same key gives it back.</summary>
        Public Shared Function Encode(Text As String, Key As String) As String
            If String.IsNullOrEmpty(Text) Then Return String.Empty
            Return Convert.ToBase64String(Mix(Encoding.UTF8.GetBytes(Text), Key))
        End Function

        Public Shared Function Decode(Text As String, Key As String) As String
            If String.IsNullOrEmpty(Text) Then Return String.Empty
            Return Encoding.UTF8.GetString(Mix(Convert.FromBase64String(Text), Key))
        End Function

        Private Shared Function Mix(Data As Byte(), Key As String) As Byte()
            Dim K As Byte() = Encoding.UTF8.GetBytes(If(Key, String.Empty))
            If K.Length = 0 Then Return Data
            Return Data.Select(Function(B, i) B Xor K(i Mod K.Length)).ToArray
        End Function

    End Class

    Public NotInheritable Class DateFunction
        Public Enum WeekDays As Byte
            Nessuno
            Lunedi
            Martedi
            Mercoledi
            Giovedi
            Venerdi
            Sabato
            Domenica
        End Enum
    End Class

    Public Module Extensions
        <Extension>
        Public Function IsNullOrEmpty(Values As String()) As Boolean
            Return Values Is Nothing OrElse Values.Length = 0
        End Function
    End Module

End Namespace
