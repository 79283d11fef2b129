Partial Public Class WorkshopERP

    Partial Public Class Items

        ''' <summary>
        ''' Each Items instance keeps the database it was given.
        ''' </summary>
        Private mydb As General.Database

        Public Sub New(db As General.Database)
            Try
                mydb = db
            Catch ex As Exception

            End Try
        End Sub

    End Class

End Class
