' Stand-in for mawk.exe, mawk 1.3.3 adapted for MBCS (Shift_JIS) on Windows, which can't be had
' here. It takes the command line that Script2exe gives mawk.exe and hands the awk work to Debian's
' gawk: each Shift_JIS character becomes one code point that keeps Shift_JIS order (U+F0000 plus its
' code), gawk runs the program on those in C.UTF-8, and what it prints is mapped back to Shift_JIS.
Imports System.IO
Imports System.Text

Class Mawk

    Shared Function Main(ByVal args As String()) As Integer

        Dim cmd As String = ""
        Dim temps As New List(Of String)
        Dim p As Process

        Try
            For i As Integer = 0 To args.Length - 1
                Dim item As String = args(i)
                If item = "-" AndAlso i > 0 AndAlso args(i - 1) = "-f" Then
                    ' "-f -": the program comes on standard input. Once it is read, standard input
                    ' is at its end, which is what gawk then reads when no data file is named.
                    Dim program As New MemoryStream()
                    Console.OpenStandardInput().CopyTo(program)
                    item = TempFile(KeepUnknownEscapes(ToGawk(program.ToArray())), temps)
                ElseIf File.Exists(item) Then
                    item = TempFile(ToGawk(File.ReadAllBytes(item)), temps)
                Else
                    item = ToGawk(Encoding.GetEncoding(932).GetBytes(item))
                End If
                cmd &= " """ & item.Replace("\", "\\").Replace("""", "\""") & """"
            Next

            Dim psi As New ProcessStartInfo("gawk", cmd)
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.StandardOutputEncoding = New UTF8Encoding(False)
            psi.EnvironmentVariables("LC_ALL") = "C.UTF-8"
            p = Process.Start(psi)
            Dim report As Byte() = FromGawk(p.StandardOutput.ReadToEnd())
            Console.OpenStandardOutput().Write(report, 0, report.Length)
            p.WaitForExit()
            Return p.ExitCode
        Finally
            For Each temp As String In temps
                File.Delete(temp)
            Next
        End Try

    End Function

    Shared Function TempFile(ByVal text As String, ByVal temps As List(Of String)) As String
        Dim name As String = Path.GetTempFileName()
        temps.Add(name)
        File.WriteAllText(name, text, New UTF8Encoding(False))
        Return name
    End Function

    ' A double-byte character is a lead byte (&H81-&H9F, &HE0-&HFC) and its trail byte.
    Shared Function ToGawk(ByVal bytes As Byte()) As String
        Dim text As New StringBuilder()
        Dim i As Integer = 0
        While i < bytes.Length
            Dim code As Integer = bytes(i)
            If ((code >= &H81 AndAlso code <= &H9F) OrElse (code >= &HE0 AndAlso code <= &HFC)) AndAlso i + 1 < bytes.Length Then
                i += 1
                code = code * 256 + bytes(i)
            End If
            If code < &H80 Then
                text.Append(ChrW(code))
            Else
                text.Append(Char.ConvertFromUtf32(&HF0000 + code))
            End If
            i += 1
        End While
        Return text.ToString()
    End Function

    Shared Function FromGawk(ByVal text As String) As Byte()
        Dim bytes As New List(Of Byte)
        Dim i As Integer = 0
        While i < text.Length
            Dim code As Integer = Char.ConvertToUtf32(text, i)
            i += If(code > &HFFFF, 2, 1)
            If code >= &HF0000 Then
                code -= &HF0000
                If code > &HFF Then bytes.Add(CByte(code >> 8))
                bytes.Add(CByte(code And &HFF))
            Else
                bytes.AddRange(Encoding.GetEncoding(932).GetBytes(Char.ConvertFromUtf32(code)))
            End If
        End While
        Return bytes.ToArray()
    End Function

    ' In a string constant mawk keeps the backslash of an escape that it doesn't know, so "\&lt;"
    ' stays \&lt; and gsub puts a literal &; gawk drops it. Such a backslash is doubled inside string
    ' constants, not in regex literals or comments.
    Shared Function KeepUnknownEscapes(ByVal program As String) As String
        Dim text As New StringBuilder()
        Dim inside As Char = " "c           ' " in a string, / in a regex, # in a comment
        Dim last As Char = ControlChars.Lf  ' the last character before a token, outside them
        Dim i As Integer = 0
        While i < program.Length
            Dim c As Char = program(i)
            text.Append(c)
            If inside = "#"c Then
                If c = ControlChars.Lf Then inside = " "c : last = c
            ElseIf inside <> " "c Then
                If c = "\"c AndAlso i + 1 < program.Length Then
                    i += 1
                    If inside = """"c AndAlso "\""/abfnrtv01234567".IndexOf(program(i)) < 0 Then text.Append("\"c)
                    text.Append(program(i))
                ElseIf c = inside Then
                    inside = " "c : last = c
                End If
            ElseIf c = """"c OrElse c = "#"c OrElse (c = "/"c AndAlso ("(,~!=&|{};" & ControlChars.Lf).IndexOf(last) >= 0) Then
                inside = c
            ElseIf c <> " "c AndAlso c <> ControlChars.Tab Then
                last = c
            End If
            i += 1
        End While
        Return text.ToString()
    End Function

End Class
