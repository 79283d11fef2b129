Partial Public Class WorkshopERP
    Partial Public Class TimeTracking
        ''' <summary>
        ''' Database handle supplied through the constructor.
        ''' </summary>
        Private mydb As General.Database
        ''' <summary>
        ''' Keeps the caller's database reference; Nothing is stored without a check.
        ''' </summary>
        Public Sub New(ByVal db As General.Database)
            Try
                mydb = db
            Catch ex As System.Exception
            End Try
        End Sub
    End Class
End Class
