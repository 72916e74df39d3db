' Keeps the IVA table of each company up to date. It can insert a row with the next free code,
' update or delete a row by code, and read either a company's codes or one row with its debit and
' credit account names from PLANCUENTAS. Each public method opens a connection with ser.Abrir,
' keeps it in the shared cnn field and releases it with ser.Cerrar. Because cnn, cmd, da and ds
' are instance fields, overlapping calls on one instance would overwrite each other's connection
' and command. Insertar and Modificar handle input the same way. A zero or non-numeric account
' code becomes database NULL through the "NULL" marker that ValorCuenta reads, and priority 1
' triggers a reset of the company's priority first.
Imports Funcion
Imports BD
Imports System.Data.SqlClient
Imports System.Data
Imports System.Globalization

Public Class Iva
    Private sql As String
    Private ser As New BD.ABD
    Private sentFuncion As New Funcion.Funcion
    Private cmd As SqlClient.SqlCommand
    Private ds As DataSet
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private cnn As SqlConnection
    Private fecha As Date

    ''' <summary>
    ''' Maps the "NULL" marker set by Insertar and Modificar to DBNull, so the column gets a real
    ''' NULL instead of the four-letter text. Any other code passes through unchanged as a string.
    ''' </summary>
    Private Function ValorCuenta(ByVal codigo As String) As Object
        If codigo = "NULL" Then
            Return DBNull.Value
        End If
        Return codigo
    End Function

    Public Function Insertar(ByVal codUsuario As Integer, _
                   ByVal EmpCodigo As String, _
                   ByVal numIva As String, _
                   ByVal desIva As String, _
                   ByVal PorcentajeIVa As String, _
                   ByVal Coeficiente As String, _
                   ByVal Prioridad As String, _
                   ByVal Codigo_Cuenta_Debito As String, _
                   ByVal Codigo_Cuenta_Credito As String) As Integer


        cnn = ser.Abrir

        ' The value from MaximoMas1 is used as the new CODIVA, and a result of 0 becomes 1. Since
        ' a successful insert never returns 0, callers can read 0 as failure.
        Dim correlativo As Long = sentFuncion.MaximoMas1("CODIVA", "IVA", cnn)
        If correlativo = 0 Then
            correlativo = 1
        End If

        ' Val reads only leading digits. So "" or "abc" gives 0 and the account is stored as NULL,
        ' while "0015" is kept as the text "0015".
        If Val(Codigo_Cuenta_Debito) = 0 Then
            Codigo_Cuenta_Debito = "NULL"
        End If

        If Val(Codigo_Cuenta_Credito) = 0 Then
            Codigo_Cuenta_Credito = "NULL"
        End If

        ' Val gives 0 for empty or non-numeric text, which clears no priority.
        If Val(Prioridad) = 1 Then
            ' The check and the priority reset run before the Try and outside the insert command.
            ' If the insert then fails, nothing here restores the earlier priority.
            If sentFuncion.ExistePrioridad("IVA", "CODIVA", EmpCodigo, "codempresa", "prioridad") = True Then
                sentFuncion.EstablerPrioridad("IVA", codUsuario, EmpCodigo, "CODUSUARIO", "FECGRA", "codempresa", "prioridad", 0)
            End If
        End If


        Try
            sql = "INSERT INTO IVA(CODIVA, CODUSUARIO, CODEMPRESA, NUMIVA, DESIVA, FECGRA, PORCENTAJEIVA, COHEFICIENTE, PRIORIDAD, CUENTADEBE, CUENTAHABER) VALUES( " & _
            "@CODIVA, @CODUSUARIO, @CODEMPRESA, @NUMIVA, " & _
            "@DESIVA, GETDATE(), " & _
            " @PORCENTAJEIVA, @COHEFICIENTE, @PRIORIDAD, " & _
            "@CUENTADEBE, @CUENTAHABER )"

            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODIVA", CStr(correlativo))
            cmd.Parameters.AddWithValue("@CODUSUARIO", CStr(codUsuario))
            cmd.Parameters.AddWithValue("@CODEMPRESA", If(EmpCodigo, ""))
            cmd.Parameters.AddWithValue("@NUMIVA", If(numIva, ""))
            cmd.Parameters.AddWithValue("@DESIVA", If(desIva, ""))
            ' Commas become dots, so "21,5" is sent as "21.5". If(..., "") sends empty text
            ' whenever the helper returns Nothing.
            cmd.Parameters.AddWithValue("@PORCENTAJEIVA", If(Funcion.Cadenas.Reemplazar(PorcentajeIVa, ",", "."), ""))
            cmd.Parameters.AddWithValue("@COHEFICIENTE", If(Funcion.Cadenas.Reemplazar(Coeficiente, ",", "."), ""))
            cmd.Parameters.AddWithValue("@PRIORIDAD", If(Prioridad, ""))
            cmd.Parameters.AddWithValue("@CUENTADEBE", ValorCuenta(Codigo_Cuenta_Debito))
            cmd.Parameters.AddWithValue("@CUENTAHABER", ValorCuenta(Codigo_Cuenta_Credito))
            cmd.ExecuteNonQuery()
        Catch
            ' Any exception, a duplicate key included, turns into a return value of 0. The Finally
            ' block still closes the connection.
            Return 0
        Finally
            ser.Cerrar(cnn)
        End Try

        Return CInt(correlativo)

    End Function

    ''' <summary>
    ''' Returns False only when an exception is raised. The row count from ExecuteNonQuery is
    ''' ignored, so a key that matches no row still returns True.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean
        cnn = ser.Abrir
        Try
            sql = "DELETE FROM IVA " & _
                  "WHERE CODIVA = @CODIVA"
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODIVA", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only CODIVA selects the row. NUMIVA and CODEMPRESA are never changed here, and EmpCodigo
    ''' serves only the priority reset.
    ''' </summary>
    Public Function Modificar(ByVal codIva As Integer, _
                        ByVal codUsuario As Integer, _
                        ByVal EmpCodigo As Long, _
                        ByVal numIva As String, _
                        ByVal desIva As String, _
                        ByVal PorcentajeIva As String, _
                        ByVal Coeficiente As String, _
                        ByVal Prioridad As String, _
                        ByVal Codigo_Cuenta_Debito As String, _
                        ByVal Codigo_Cuenta_Credito As String) As Boolean
        cnn = ser.Abrir

        If Val(Prioridad) = 1 Then
            If sentFuncion.ExistePrioridad("IVA", "CODIVA", EmpCodigo, "codempresa", "prioridad") = True Then
                sentFuncion.EstablerPrioridad("IVA", codUsuario, EmpCodigo, "CODUSUARIO", "FECGRA", "codempresa", "prioridad", 0)
            End If
        End If

        If Val(Codigo_Cuenta_Debito) = 0 Then
            Codigo_Cuenta_Debito = "NULL"
        End If

        If Val(Codigo_Cuenta_Credito) = 0 Then
            Codigo_Cuenta_Credito = "NULL"
        End If


        Try
            sql = "UPDATE IVA SET " & _
                    "CODUSUARIO = @CODUSUARIO, " & _
                    "DESIVA = @DESIVA, " & _
                    "FECGRA = GETDATE(), " & _
                    "PORCENTAJEIVA = @PORCENTAJEIVA, " & _
                    "COHEFICIENTE = @COHEFICIENTE, " & _
                    "PRIORIDAD = @PRIORIDAD, " & _
                    "CUENTADEBE = @CUENTADEBE, " & _
                    "CUENTAHABER = @CUENTAHABER " & _
                    "WHERE CODIVA=@CODIVA"
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODUSUARIO", CStr(codUsuario))
            cmd.Parameters.AddWithValue("@DESIVA", If(desIva, ""))
            cmd.Parameters.AddWithValue("@PORCENTAJEIVA", If(Funcion.Cadenas.Reemplazar(PorcentajeIva, ",", "."), ""))
            cmd.Parameters.AddWithValue("@COHEFICIENTE", If(Funcion.Cadenas.Reemplazar(Coeficiente, ",", "."), ""))
            cmd.Parameters.AddWithValue("@PRIORIDAD", If(Prioridad, ""))
            cmd.Parameters.AddWithValue("@CUENTADEBE", ValorCuenta(Codigo_Cuenta_Debito))
            cmd.Parameters.AddWithValue("@CUENTAHABER", ValorCuenta(Codigo_Cuenta_Credito))
            ' SqlClient binds parameters by name, so adding @CODIVA last does not affect the WHERE
            ' clause.
            cmd.Parameters.AddWithValue("@CODIVA", CStr(codIva))
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns one table with the CODIVA of every row of the company, or an empty table if it has
    ''' none. cod_empresa is a Long, so the text joined into the query is only digits and an
    ''' optional sign.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal cod_empresa As Long) As Data.DataSet
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter("SELECT CODIVA FROM IVA WHERE CODEMPRESA = " & cod_empresa & "", cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, _
                                          ByVal cod_empresa As Long) As Data.DataSet
        cnn = ser.Abrir
        ' Each account gets its number and description through scalar subqueries on PLANCUENTAS.
        ' ISNULL affects only the code columns. For a row with no debit account, CODCUENTADEBE is
        ' 0 while NUMCUENTADEBE and DESCUENTADEBE stay NULL.
        sql = " SELECT I.CODUSUARIO, RTRIM(I.DESIVA) AS DESIVA, RTRIM(I.NUMIVA) AS NUMIVA, " & _
               "  I.FECGRA, I.PORCENTAJEIVA, I.COHEFICIENTE, I.PRIORIDAD,  " & _
               " ISNULL(I.CUENTADEBE, 0) AS CODCUENTADEBE,  " & _
               " RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTADEBE = PLA.CODPLANCUENTA)) AS NUMCUENTADEBE, " & _
               " RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTADEBE = PLA.CODPLANCUENTA)) AS DESCUENTADEBE, " & _
               " ISNULL(I.CUENTAHABER, 0)AS CODCUENTAHABER, " & _
               " RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTAHABER = PLA.CODPLANCUENTA)) AS NUMCUENTAHABER, " & _
               " RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTAHABER = PLA.CODPLANCUENTA)) AS DESCUENTAHABER " & _
               " FROM IVA I " & _
               " WHERE I.CODIVA = " & codigo_de_busqueda & _
               " AND I.CODEMPRESA = " & cod_empresa & ""
        ' The result is an empty table when the code does not belong to the given company. Callers
        ' therefore need to check the row count before reading the first row.
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

End Class
