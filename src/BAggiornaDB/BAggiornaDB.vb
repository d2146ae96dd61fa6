' Drops every index returned for every user table on a SQL Server connection. DropAllIndex reads
' the table names from sysobjects and asks GetCommandDropIndexOfTableSQL for one DROP INDEX
' statement per index. It then runs those statements one by one on the same connection. Errors
' come back as text, not as exceptions.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports EllaNix.BAggiornaDB

Namespace BAggiornaDB
	Module BAggiornaDB

		''' <summary>
		''' Runs each statement with a 30-second timeout. Returns "" on success, or
		''' "[Source]:Message" for the first failure. Statements already run are not undone, so a
		''' failure can leave some tables without indexes and others untouched. With no connection,
		''' the first ApriDT call throws and its message is returned.
		''' </summary>
		Public Function DropAllIndex(Optional cnn As EllaNix.BData.BConnection = Nothing) As String
			Dim CommandSQL As String = "SELECT Name FROM sysobjects WHERE xtype='U' ORDER BY Name"
			Dim DT_Tbls As EllaNix.BData.BDataTable = Nothing
			Dim ALdb As ArrayList = Nothing

			Try
				DT_Tbls = cnn.ApriDT(CommandSQL, True, 30, True)
				If DT_Tbls IsNot Nothing AndAlso DT_Tbls.Rows.Count > 0 Then
					For Each R As DataRow In DT_Tbls.Rows
						ALdb = GetCommandDropIndexOfTableSQL(cnn, R("Name"))
						If ALdb IsNot Nothing AndAlso ALdb.Count > 0 Then
							For V1 = 0 To ALdb.Count - 1
								If cnn IsNot Nothing Then
									cnn.ExecuteNonQuery(ALdb.Item(V1), 30)
								End If
							Next
						End If
					Next
					' DT_Tbls is reset to Nothing so the Finally block does not dispose it a
					' second time.
					DT_Tbls.Dispose()
					DT_Tbls = Nothing
				End If

				Return ""
			Catch ex As Exception
				Return "[" + ex.Source + "]:" + ex.Message
			Finally
				If DT_Tbls IsNot Nothing Then
					DT_Tbls.Dispose()
					DT_Tbls = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Returns Nothing when the table has no matching sysindexes rows (only rows with status 0
		''' are read). Rows whose name is empty or null are skipped.
		''' </summary>
		Private Function GetCommandDropIndexOfTableSQL(cnn As EllaNix.BData.BConnection, TblName As String) As ArrayList
			Dim CommandSQL As String = "Select i.ID,i.indid, i.[name] as IXName From sysobjects as o inner join sysindexes as i on (o.ID = i.ID) WHERE i.status = 0 and o.[name] = '{0}'"
			Dim DT_Tbls As EllaNix.BData.BDataTable = Nothing
			Dim DropComando As String = "DROP INDEX [{0}].[{1}]"
			Dim ComandoDrop As String
			Dim ALdb As ArrayList = Nothing

			Try
				' Quotes are doubled for the string literal: a table named O'Hara becomes
				' 'O''Hara'.
				DT_Tbls = cnn.ApriDT(String.Format(CommandSQL, (TblName & "").Replace("'", "''")), True, 30, True)
				If DT_Tbls IsNot Nothing AndAlso DT_Tbls.Rows.Count > 0 Then
					ALdb = New ArrayList
					For Each R As DataRow In DT_Tbls.Rows
						If R("IXName") & "" <> "" Then
							' Closing brackets are doubled inside the bracketed names: an index
							' a]b becomes [a]]b].
							ComandoDrop = String.Format(DropComando, (TblName & "").Replace("]", "]]"), (R("IXName") & "").Replace("]", "]]"))
							ALdb.Add(ComandoDrop)
						End If
					Next
				End If

				Return ALdb
			Catch ex As Exception
				' The error goes to DropAllIndex, which reports it instead of skipping this table.
				Throw ex
			Finally
				If DT_Tbls IsNot Nothing Then
					DT_Tbls.Dispose()
					DT_Tbls = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Same query as the SQL variant, but empty index names are not filtered out. Any error
		''' yields Nothing instead of being rethrown.
		''' </summary>
		Private Function GetCommandDropIndexOfTableAccess(cnn As EllaNix.BData.BConnection, TblName As String) As ArrayList
			Dim CommandSQL As String = "Select i.ID,i.indid, i.[name] as IXName From sysobjects as o inner join sysindexes as i on (o.ID = i.ID) WHERE i.status = 0 and o.[name] = '{0}'"

			Dim DT_Tbls As EllaNix.BData.BDataTable = Nothing
			Dim DropComando As String = "DROP INDEX [{0}].[{1}]"
			Dim ComandoDrop As String
			Dim ALdb As ArrayList = Nothing

			Try
				DT_Tbls = cnn.ApriDT(String.Format(CommandSQL, (TblName & "").Replace("'", "''")), True, 30, True)
				If DT_Tbls IsNot Nothing AndAlso DT_Tbls.Rows.Count > 0 Then
					ALdb = New ArrayList
					For Each R As DataRow In DT_Tbls.Rows

						ComandoDrop = String.Format(DropComando, (TblName & "").Replace("]", "]]"), (R("IXName") & "").Replace("]", "]]"))
						ALdb.Add(ComandoDrop)
					Next
				End If

				Return ALdb
			Catch ex As Exception
				Return Nothing
			Finally
				If DT_Tbls IsNot Nothing Then
					DT_Tbls.Dispose()
					DT_Tbls = Nothing
				End If
			End Try
		End Function

	End Module
End Namespace
