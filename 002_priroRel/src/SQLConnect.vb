''' <summary>
''' Dialog that hosts UCSQLConnection. SystemConfig opens it to build and test the monitor's SQL
''' connection string; the control hands the tested string back to SystemConfig and closes it.
''' </summary>
Public Class SQLConnect

End Class
