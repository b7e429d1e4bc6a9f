Imports System.Globalization
Imports System.Threading
Imports ComunesCalif

' The host's part: creates Comunes and calls a few jobs on the values given on the command line.
' Uso: Ejemplo.exe CICLO CALIFICACION FECHA [CADENA_CONEXION]
'   mono example/bin/Debug/net48/Ejemplo.exe 2020-2021 7.3 10/06/2024
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Uso: Ejemplo.exe CICLO CALIFICACION FECHA [CADENA_CONEXION]")
            Return 1
        End If
        ' The thread culture is set before any parsing or formatting, so later CDbl conversions
        ' and the ToShortDateString calls here use es-MX rules for the decimal separator and date
        ' order.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Dim comunes As New Comunes()

        comunes.setCiclo(args(0))
        Console.WriteLine("Ciclo: " & comunes.getCiclo() & " (redondea: " & comunes.verificaCiclo() & ")")
        Console.WriteLine("Calificación formateada: " & comunes.Formatear_Calificacion_WEB(args(1), Comunes.DERECHO, Comunes.TIPOSEXAMEN_MEDICINA.ORDINARIO, True))
        Dim errore As String = ""
        Console.WriteLine("Calificación redondeada: " & comunes.Redondea_Calificacion(args(1), errore))
        Dim validacion As String = comunes.Compara_Fecha(args(2), "de aplicación", Today.ToShortDateString, "de hoy")
        ' An empty string from Compara_Fecha counts as a valid date, and any other text is printed
        ' as the reason.
        Console.WriteLine("Fecha " & args(2) & ": " & If(validacion = "", "válida", validacion))

        ' The database is queried only when a fourth argument, the connection string, is given.
        If args.Length > 3 Then
            Dim mensaje As String = ""
            Dim ciclos As DataTable = comunes.Regresa_CiclosEscolares_BD(mensaje, args(3))
            ' A Nothing table means the query gave no rows, and the text left in mensaje is
            ' printed instead.
            If ciclos Is Nothing Then
                Console.WriteLine("Ciclos escolares: " & mensaje)
            Else
                For Each fila As DataRow In ciclos.Rows
                    Console.WriteLine("Ciclo escolar: " & fila("clave_ciclo_escolar") & " " & fila("periodo") & " fin " & CDate(fila("fin_semestre")).ToShortDateString)
                Next
            End If
        End If
        ' Exit code 0 marks a completed run, and 1 marks missing arguments.
        Return 0
    End Function
End Module
