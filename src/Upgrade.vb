''' <summary>
''' Wraps a schema-data object built from a connection string and passes it the polling-upgrade
''' check, the polling upgrade itself and the login-table upgrade, rethrowing any failure as a plain
''' Exception that carries only the original message.
''' </summary>
Public Class Upgrade
	Dim mySchema As OCDB.DA.SchemaData

	Public Sub New(_cnString as string)
		' Created once here and shared by every upgrade member of this instance.
		myschema = New OCDB.DA.SchemaData(_cnString) 
	End Sub

	Public ReadOnly Property PollingUpgradeRequired() as boolean
		get
			Try
				Return myschema.CheckPollingUpgradeRequired() 
			catch ex as exception
				throw new exception (ex.message)
			End Try
		End Get 
	End Property

	Public function PollingUpgradeExecute() as boolean
		try
			return myschema.PollingUpgradeTemplate() 
		Catch ex as exception
			throw new exception (ex.message)
		End Try
	End Function

	Public function LoginTableUpgradeExecute() as boolean
		Try
			Return mySchema.LoginTableUpgrade()
		Catch ex as exception
			throw new exception (ex.message)
		end Try
	End function
End Class
