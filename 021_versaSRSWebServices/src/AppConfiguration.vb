''' <summary>
''' The replication service's configuration: the connection string of the suite's database,
''' from web.config.
''' </summary>
Public Class AppConfiguration

    Public Shared ReadOnly Property ConnectionStringSettings() As System.Configuration.ConnectionStringSettings
        Get
            Return System.Configuration.ConfigurationManager.ConnectionStrings("SqlServerConnectionString")
        End Get
    End Property

End Class
