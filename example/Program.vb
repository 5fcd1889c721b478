Imports System.Xml

''' <summary>
''' Calls the FenviRio function named by the first argument with the remaining arguments, on the
''' sample tables beside the program, and prints the result. With --profilo FILE first, the
''' profiling report of the call is written to FILE.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim profilo As Boolean = args.Length > 1 AndAlso args(0) = "--profilo"
        If profilo Then
            FENVIRIO.CodeProfiler.FileName = args(1)
            FENVIRIO.CodeProfiler.Prof_Start()
            args = args.Skip(2).ToArray()
        End If
        If args.Length = 0 Then
            Console.Error.WriteLine("uso: Esempio [--profilo file] Funzione [argomenti...]   (es. SettimaneDelMese 2014-12)")
            Return 1
        End If
        FENVIRIO.FenviRio.ImpostaPercorsoAlternativo(AppDomain.CurrentDomain.BaseDirectory)
        Using fr As New FENVIRIO.FenviRio
            Dim argomenti As Object() = args.Skip(1).Cast(Of Object)().ToArray()
            Dim risultato As Object = CallByName(fr, args(0), CallType.Method, argomenti)
            If TypeOf risultato Is XmlNode Then
                Console.WriteLine(CType(risultato, XmlNode).OuterXml)
            ElseIf TypeOf risultato Is Array Then
                Console.WriteLine(String.Join(",", CType(risultato, Array).Cast(Of Object)()))
            Else
                Console.WriteLine(risultato)
            End If
        End Using
        If profilo Then FENVIRIO.CodeProfiler.Prof_End()
        FENVIRIO.GestoreControlliNew.Term()
        Return 0
    End Function
End Module
