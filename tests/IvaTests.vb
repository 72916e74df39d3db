Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports Xunit

' Each test starts on an empty IVA table of the stand-in, with the accounts of example/Cuentas.sql.
Public Class IvaTests
    ''' <summary>
    ''' xUnit creates a new IvaTests for each test, so each test gets its own Iva and runs the
    ''' constructor's DELETE first.
    ''' </summary>
    Private ReadOnly iva As New SentIva.Iva

    ''' <summary>
    ''' This runs once, before any test: it starts the server on a free port (0), loads IVA.sql and
    ''' Cuentas.sql, and points BD_CONEXION at that port before BD.ABD.Abrir reads it.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("BD_CONEXION", "Server=127.0.0.1," & SqlServer.Servidor.Iniciar(0, "IVA.sql", "Cuentas.sql") & ";User ID=sa;Password=x")
    End Sub

    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
        Dim cnn = New BD.ABD().Abrir()
        ' Emptying IVA gives each test the empty table that Insertar_NumeraDesdeUno relies on when
        ' it expects the codes 1 and then 2.
        Call New SqlCommand("DELETE FROM IVA", cnn).ExecuteNonQuery()
        cnn.Close()
    End Sub

    ''' <summary>
    ''' User 7, number "01" and percentage "10,5" are fixed; under es-PY the percentage is expected
    ''' to read back as 10.5.
    ''' </summary>
    Private Function Agregar(ByVal empresa As String, Optional ByVal prioridad As String = "0", Optional ByVal cuenta As String = "") As Integer
        Return iva.Insertar(7, empresa, "01", "IVA", "10,5", "1", prioridad, cuenta, "2")
    End Function

    Private Function Fila(ByVal codigo As Integer, Optional ByVal empresa As Long = 1) As DataRow
        Return iva.DsRecorrerDescripcion(codigo, empresa).Tables(0).Rows(0)
    End Function

    <Fact>
    Public Sub Insertar_NumeraDesdeUno()
        Assert.Equal(1, Agregar("1"))
        Assert.Equal(2, Agregar("2"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_SoloLaEmpresa()
        Dim codigo = Agregar("1")
        Agregar("2")
        Dim filas = iva.DsRecorrerCodigo(1).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        Assert.Equal(CLng(codigo), filas(0)("CODIVA"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_TraeLasCuentasYElPorcentaje()
        Dim fila = Me.Fila(Agregar("1", , "1"))
        Assert.Equal(10.5, fila("PORCENTAJEIVA"))
        Assert.Equal("1.1.05.01", CStr(fila("NUMCUENTADEBE")))
        Assert.Equal("IVA debito fiscal", CStr(fila("DESCUENTAHABER")))
    End Sub

    <Fact>
    Public Sub Insertar_CuentaVaciaCeroOTextoQuedaNula()
        ' The three inputs are an empty account, "0" and non-numeric text, and each must leave
        ' CODCUENTADEBE at 0 and NUMCUENTADEBE null.
        For Each cuenta In {"", "0", "x"}
            Dim fila = Me.Fila(Agregar("1", , cuenta))
            Assert.Equal(0L, fila("CODCUENTADEBE"))
            Assert.Equal(DBNull.Value, fila("NUMCUENTADEBE"))
        Next
    End Sub

    <Fact>
    Public Sub Modificar_MantieneNumeroYEmpresa()
        Dim codigo = Agregar("1")
        Assert.True(iva.Modificar(codigo, 9, 2, "99", "Nuevo", "5", "1", "0", "1", ""))
        Dim fila = Me.Fila(codigo)
        Assert.Equal("01", CStr(fila("NUMIVA")))
        Assert.Equal("Nuevo", CStr(fila("DESIVA")))
        Assert.Equal(9L, fila("CODUSUARIO"))
        Assert.Equal(0L, fila("CODCUENTAHABER"))
    End Sub

    <Fact>
    Public Sub Prioridad_QuedaUnaPreferidaPorEmpresa()
        Dim primera = Agregar("1", "1")
        Dim otraEmpresa = Agregar("2", "1")
        ' A second priority-1 row for company 1 is expected to clear the first one, while company
        ' 2's row keeps 1; Modificar with priority "1" later moves the priority back to the first
        ' row.
        Dim segunda = Agregar("1", "1")
        Assert.Equal(0L, Fila(primera)("PRIORIDAD"))
        Assert.Equal(1L, Fila(otraEmpresa, 2)("PRIORIDAD"))
        Assert.True(iva.Modificar(primera, 7, 1, "01", "IVA", "10", "1", "1", "", ""))
        Assert.Equal(1L, Fila(primera)("PRIORIDAD"))
        Assert.Equal(0L, Fila(segunda)("PRIORIDAD"))
    End Sub

    <Fact>
    Public Sub Eliminar_RecortaLaClave()
        ' The key is sent with a leading space and a trailing tab and must still match the row,
        ' while Nothing must give False.
        Assert.True(iva.Eliminar(" " & Agregar("1") & vbTab))
        Assert.Equal(0, iva.DsRecorrerCodigo(1).Tables(0).Rows.Count)
        Assert.False(iva.Eliminar(Nothing))
    End Sub
End Class
