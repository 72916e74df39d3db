Imports System.Data.SqlClient

Namespace Global.Funcion
    ''' <summary>
    ''' Helpers on a table and columns named by the caller; the values go in as parameters.
    ''' </summary>
    Public Class Funcion
        Private ser As New BD.ABD

        ''' <summary>The highest value of the column plus one, or 0 when the table has no row.</summary>
        Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlConnection) As Long
            Dim valor = New SqlCommand("SELECT MAX(" & campo & ") + 1 FROM " & tabla, cnn).ExecuteScalar()
            Return If(IsDBNull(valor), 0, CLng(valor))
        End Function

        ''' <summary>True when a row of the company has priority 1.</summary>
        Public Function ExistePrioridad(ByVal tabla As String, ByVal campoClave As String, ByVal empresa As String,
                                        ByVal campoEmpresa As String, ByVal campoPrioridad As String) As Boolean
            Dim cnn = ser.Abrir
            Try
                Dim cmd As New SqlCommand("SELECT COUNT(" & campoClave & ") FROM " & tabla &
                                          " WHERE " & campoEmpresa & " = @EMPRESA AND " & campoPrioridad & " = 1", cnn)
                cmd.Parameters.AddWithValue("@EMPRESA", empresa)
                Return CLng(cmd.ExecuteScalar()) > 0
            Finally
                ser.Cerrar(cnn)
            End Try
        End Function

        ''' <summary>Sets the priority of every row of the company, with the user and the date.</summary>
        Public Sub EstablerPrioridad(ByVal tabla As String, ByVal usuario As Integer, ByVal empresa As String,
                                     ByVal campoUsuario As String, ByVal campoFecha As String, ByVal campoEmpresa As String,
                                     ByVal campoPrioridad As String, ByVal prioridad As Integer)
            Dim cnn = ser.Abrir
            Try
                Dim cmd As New SqlCommand("UPDATE " & tabla & " SET " & campoPrioridad & " = @PRIORIDAD, " & campoUsuario &
                                          " = @USUARIO, " & campoFecha & " = GETDATE() WHERE " & campoEmpresa & " = @EMPRESA", cnn)
                cmd.Parameters.AddWithValue("@PRIORIDAD", CStr(prioridad))
                cmd.Parameters.AddWithValue("@USUARIO", CStr(usuario))
                cmd.Parameters.AddWithValue("@EMPRESA", empresa)
                cmd.ExecuteNonQuery()
            Finally
                ser.Cerrar(cnn)
            End Try
        End Sub
    End Class

    Public Class Cadenas
        ''' <summary>The text with each search string replaced, or Nothing for Nothing.</summary>
        Public Shared Function Reemplazar(ByVal texto As String, ByVal buscado As String, ByVal reemplazo As String) As String
            Return texto?.Replace(buscado, reemplazo)
        End Function
    End Class
End Namespace
