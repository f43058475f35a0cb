' The library's example: builds the v2 export zip of a school's year (students, enrolments, the
' lessons of a month, calendar, assessment instruments) from the database stand-in, writes it and
' prints each file it holds with its size. How to run it: README.
Imports System.IO.Compression
Imports ExportacaoIGEFE

Module Exemplo
    ''' <summary>Exemplo escola ano mês-das-aulas(aaaa-mm) [ficheiro.zip]</summary>
    Sub Main(args As String())
        Dim idEscola = CInt(args(0)), ano = CInt(args(1)), mes = Date.ParseExact(args(2), "yyyy-MM", Nothing)
        Dim ficheiro = If(args.Length > 3, args(3), "exportacao.zip")
        Dim escola As New InovarDal.DALIDENT.Escola(idEscola)
        Dim zip = IGEFEAlunosService_v2.GerarZip(idEscola, Now, "1.0", CInt(escola.CodigoEscola), ano, $"{ano}-{(ano + 1) Mod 100:00}",
                                                 True, True, True, True, True, mes, Environment.UserName, "Exemplo")
        IO.File.WriteAllBytes(ficheiro, zip)
        Console.WriteLine(IO.Path.GetFullPath(ficheiro))
        Using z = ZipFile.OpenRead(ficheiro)
            For Each entrada In z.Entries
                Console.WriteLine($"  {entrada.Name,-22}{entrada.Length,8} bytes")
            Next
        End Using
    End Sub
End Module
