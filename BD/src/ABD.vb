''' <summary>
''' Connection to the program's database. The connection string is the host program's, named "BD"
''' in its configuration file.
''' </summary>
Public Class ABD

    'Abre una conexión nueva con la cadena "BD" de la configuración
    Public Function Abrir() As SqlConnection
        Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
        cnn.Open()
        Return cnn
    End Function

    'Cierra la conexión abierta por Abrir
    Public Sub Cerrar(ByRef cnn As SqlConnection)
        cnn.Close()
    End Sub

End Class
