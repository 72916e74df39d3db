' Does the calling program's part: runs each call of SentIva.Iva and prints what it returns.
Imports System.Data
Imports System.Globalization

Module Program
    Sub Main()
        ' The culture is set before any call so that the amounts below written with a decimal
        ' comma, such as "0,5" and "5,5", follow this culture's number format.
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
        Dim iva As New SentIva.Iva
        Dim general = iva.Insertar(1, "1", "01", "IVA 10%", "10", "1", "1", "1", "2")
        Dim reducido = iva.Insertar(1, "1", "02", "IVA 5%", "5", "0,5", "0", "", "")
        Console.WriteLine("Insertar: " & general & ", " & reducido)
        ' Modificar is given the code that Insertar returned for the reduced rate, and its result
        ' is printed as is.
        Console.WriteLine("Modificar: " & iva.Modificar(reducido, 1, 1, "02", "IVA 5,5%", "5,5", "0,55", "0", "", ""))
        For Each codigo As DataRow In iva.DsRecorrerCodigo(1).Tables(0).Rows
            Console.WriteLine("DsRecorrerCodigo: " & codigo("CODIVA"))
            ' Each CODIVA listed for company 1 is passed back with the same company, and only the
            ' first row of the returned table is printed.
            Dim fila = iva.DsRecorrerDescripcion(codigo("CODIVA"), 1).Tables(0).Rows(0)
            Console.WriteLine("DsRecorrerDescripcion: " & String.Join(" | ", fila.ItemArray))
        Next
        Console.WriteLine("Eliminar: " & iva.Eliminar(general) & ", " & iva.Eliminar(reducido))
    End Sub
End Module
