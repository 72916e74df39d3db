Imports System.Data.SqlClient

Namespace Global.BD
    ''' <summary>
    ''' Opens and closes the connections to the database named by the setting BD_CONEXION.
    ''' </summary>
    Public Class ABD
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(Environment.GetEnvironmentVariable("BD_CONEXION"))
            cnn.Open()
            Return cnn
        End Function

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
