Namespace Data
	''' <summary>
	''' Clase que controla las transacciones de BD
	''' </summary>
	Public Class DBTransaction

		''' <summary>
		''' Objeto DBManager que controla la ejecución SQL.  
		''' </summary>
		Private DBManager As DBManager

		''' <summary>
		''' Clase privada que guarda la conexión 
		''' y la transacción de una transacción
		''' </summary>
		Private Class clsAmbito
			Public connexion As IDbConnection
			Public transaccion As IDbTransaction
		End Class

		''' <summary>
		''' Lista en la que se van guardando las transacciones activas
		''' </summary>
		Private lsTransaccionesActivas As SortedList(Of Integer, DBTransaction.clsAmbito)

		''' <summary>
		''' Constructor que recibe por parametros el manager activo 
		''' para la ejecución de transacciones.  
		''' </summary>
		Public Sub New(ByVal manager As DBManager)
			Me.DBManager = manager
			lsTransaccionesActivas = New SortedList(Of Integer, clsAmbito)
		End Sub


		Private Shadows Function DarIdTransaccion() As Integer
			Dim rnd = New Random()
			Return rnd.Next(0, Integer.MaxValue)
		End Function
		''' <summary>
		''' Método para iniciar una transacción.  Comprueba si la transacción 
		''' ya se había iniciado para que pueda ser llamado varias veces.
		''' </summary>
		Public Shadows Function Begin() As Integer
			Dim ambito As New clsAmbito
			Dim cnt As Integer = lsTransaccionesActivas.Count
			If lsTransaccionesActivas.ContainsKey(cnt) Then
				cnt = DarIdTransaccion()
				Console.WriteLine(cnt)
			End If
			Try
				lsTransaccionesActivas.Add(cnt, ambito)
				lsTransaccionesActivas(cnt).connexion = DBManager.Factory.GetConnection
				lsTransaccionesActivas(cnt).connexion.Open()
				lsTransaccionesActivas(cnt).transaccion = ambito.connexion.BeginTransaction
			Catch ex As Exception 
				If lsTransaccionesActivas(cnt) IsNot ambito Then Return Begin()
				lsTransaccionesActivas.Remove(cnt)
				If ambito.connexion IsNot Nothing Then ambito.connexion.Dispose()
				Throw
			End Try
			Return cnt
		End Function
		

		''' <summary>
		''' Método para aceptar los cambios realizados por la transacción.
		''' </summary>
		Public Shadows Sub Commit(ByVal intIdTransaccion As Integer)
			lsTransaccionesActivas(intIdTransaccion).transaccion.Commit()
			lsTransaccionesActivas(intIdTransaccion).connexion.Close()
			lsTransaccionesActivas.Remove(intIdTransaccion)
		End Sub

		''' <summary>
		''' Método para cancelar los cambios realizados por la transacción
		''' </summary>
		Public Shadows Sub Rollback(ByVal intIdTransaccion As Integer)
			Try
				If lsTransaccionesActivas(intIdTransaccion).connexion.State = ConnectionState.Open Then
					lsTransaccionesActivas(intIdTransaccion).transaccion.Rollback()
					lsTransaccionesActivas(intIdTransaccion).connexion.Close()
				End If
				lsTransaccionesActivas.Remove(intIdTransaccion)
			Catch ex As Exception When lsTransaccionesActivas.ContainsKey(intIdTransaccion)
				Dim cn As IDbConnection = lsTransaccionesActivas(intIdTransaccion).connexion
				lsTransaccionesActivas.Remove(intIdTransaccion)
				cn.Close()
			Catch ex As Exception

			End Try
		End Sub


		''' <summary>
		''' Método para retornar la conexión de base de datos activa
		''' 
		''' </summary>
		''' <param name="intIdTransaccion">Identificadir de la transaccíon a solicitar</param>
		''' <returns>La conexión referente al identificador de la transacción. Si no existe retorna La conexíon principal</returns>
		Public Function DarConexion(ByVal intIdTransaccion As Integer) As IDbConnection
			If lsTransaccionesActivas.ContainsKey(intIdTransaccion) Then
				Return lsTransaccionesActivas(intIdTransaccion).connexion
			Else
				Return DBManager._ActiveConnection
			End If
		End Function

		''' <summary>
		''' Método para retornar la transacción
		''' 
		''' </summary>
		''' <param name="intIdTransaccion">Identificadir de la transaccíon a solicitar</param>
		''' <returns>La transacción referente al identificador de transacción</returns>
		Public Function DarTransaccion(ByVal intIdTransaccion As Integer) As IDbTransaction
			If lsTransaccionesActivas.ContainsKey(intIdTransaccion) Then
				Return lsTransaccionesActivas(intIdTransaccion).transaccion
			Else
				Return Nothing
			End If
		End Function

	End Class
End Namespace
