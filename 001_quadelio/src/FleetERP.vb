Imports quadelio.General

Partial Public Class FleetERP

	Partial Public Class Accidents

		''' <summary>
		''' Holds the Database passed to the constructor, stored without copying it.
		''' </summary>
		Dim mydb As Database

		Public Sub New(db As Database)
			Try
				mydb = db
			Catch ex As Exception

			End Try
		End Sub

	End Class

End Class
