Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Intersoft.Net.FTP

	''' <summary>
	''' Conexión de datos del FTP: recibe listados y ficheros y envía ficheros
	''' </summary>
	Public Class DataConnection
		Inherits SocketConnection

		Public Event BytesTransferidos(ByVal NumBytes As Integer, ByVal TotalBytes As Integer)
		Public Event ListadoFichero(ByVal objFile As FTPFile)

		Protected m_bPassive As Boolean

		''' <summary>
		''' Constructor
		''' </summary>
		Public Sub New()
			MyBase.New("", 0)
		End Sub

		''' <summary>
		''' Open a connection in ACTIVE mode
		''' </summary>
		''' <returns>Un SocketError vacío si no ha habido error</returns>
		Public Overloads Function Connect() As SocketError
			Dim Err As SocketError = New SocketError

			Try
				m_strHost = System.Net.Dns.GetHostName() 'Nos conectamos con el propio sistema local (DataPocket)
				Dim ipAddress As IPAddress = Dns.Resolve(m_strHost).AddressList(0)
				MyBase.m_clientSocket.Bind(New IPEndPoint(ipAddress, 0))   'Escuchamos el en primer puerto disponible
				m_iPort = DirectCast(m_clientSocket.LocalEndPoint, IPEndPoint).Port
				MyBase.m_clientSocket.Listen(0) 'Escuchamos en el puerto asignado por el sistema
				m_bPassive = False
			Catch ex As Exception
				Err.Publish(ex, Nothing)
			End Try

			Return Err
		End Function

		''' <summary>
		''' Open a connection in PASSIVE mode
		''' </summary>
		''' <returns>Un SocketError vacío si no ha habido error</returns>
		Public Overloads Function Connect(ByVal strHost As String, ByVal iPort As Integer) As SocketError
			Dim Err As SocketError = New SocketError

			Try
				m_strHost = strHost
				m_iPort = iPort

				Err = MyBase.Connect()
				If Err.IsError = True Then
					Return Err
				End If

				m_bPassive = True
			Catch ex As Exception
				Err.Publish(ex, Nothing)
			End Try

			Return Err
		End Function

		''' <summary>
		''' Send a file
		''' </summary>
		Public Function SendFileToSocket(ByVal PathName As String) As SocketError
			Dim Err As SocketError = New SocketError
			Dim SourceStream As System.IO.FileStream

			' Buffer(BlockSize) declares an upper bound, so the array holds 4097 bytes. Each Read
			' asks for only 4096 of them.
			Dim BlockSize As Integer = 4096
			Dim BytesRead As Integer

			Try
				If (m_bPassive = False) Then
					'En este caso es cuando la IP es dinámica, "Listen/Accept".
					Dim objEscucha As Socket = m_clientSocket
					m_clientSocket = objEscucha.Accept()
					objEscucha.Close()
				End If

				SourceStream = New System.IO.FileStream(PathName, System.IO.FileMode.Open, System.IO.FileAccess.Read)

				' Create a 4K buffer.  4K is simply something I invented.
				Dim Buffer(BlockSize) As Byte

				' Do the following until we read the entire file...
				Do
					' Try to read 4K.  BytesRead is set to the number of
					' actual bytes that were read.
					BytesRead = SourceStream.Read(Buffer, 0, BlockSize)

					' If BytesRead is greater than 0, then send those bytes to the destination file.
					If (BytesRead > 0) Then
						' Send returns the number of bytes it actually sent. The loop stops when
						' Read returns 0 at end of file, and also stops if Send returns 0.
						BytesRead = m_clientSocket.Send(Buffer, BytesRead, 0)
						' If we didn't get anything, you're done.
					End If
				Loop While BytesRead > 0
			Catch ex As Exception
				Err.Publish(ex, Nothing)
			Finally
				' SourceStream is still Nothing if the file could not be opened, so this test
				' guards the Close.
				If Not (SourceStream Is Nothing) Then
					SourceStream.Close()
					SourceStream = Nothing
				End If
			End Try

			Return Err
		End Function

		''' <summary>
		''' Receive a File
		''' </summary>
		Public Function ReceiveFileFromSocket(ByVal PathName As String, ByVal TotalFileSize As Integer) As SocketError
			Dim Err As SocketError = New SocketError
			Dim DestinationStream As System.IO.FileStream

			Dim BlockSize As Integer = 1024
			Dim BytesRead As Integer

			Try
				If (m_bPassive = False) Then
					'En este caso es cuando la IP es dinámica, "Listen/Accept".
					Dim objEscucha As Socket = m_clientSocket
					m_clientSocket = objEscucha.Accept()
					objEscucha.Close()
				End If

				'Open the file... If exists, erase it
				If System.IO.File.Exists(PathName) Then System.IO.File.Delete(PathName)
				' CreateNew throws if the file exists. The Delete just above is what lets a
				' repeated download succeed.
				DestinationStream = New System.IO.FileStream(PathName, System.IO.FileMode.CreateNew)

				Dim buff(BlockSize) As Byte
				'Loop until we received empty byte(s) - The last packet will always contain 0 bytes
				Dim iTotBytesRead As Integer = 0
				Do
					' Progress is raised before each Receive. The total after the final read is
					' never reported, and the first event always carries 0.
					RaiseEvent BytesTransferidos(iTotBytesRead, TotalFileSize)

					'Read the contents of the file
					BytesRead = m_clientSocket.Receive(buff)

					'If we read greater than 0 bytes, send it to the Destination file
					If (BytesRead > 0) Then
						DestinationStream.Write(buff, 0, BytesRead)
					End If
					' A zero-byte Receive means the server closed the data connection, which is
					' how FTP marks the end of a transfer.
					iTotBytesRead += BytesRead
				Loop While BytesRead > 0
			Catch ex As Exception
				Err.Publish(ex, Nothing)
			Finally
				If Not (DestinationStream Is Nothing) Then
					DestinationStream.Close()
					DestinationStream = Nothing
				End If
			End Try

			Return Err
		End Function

		Public Function ReceiveDirList(ByVal CurrentFTPDir As String, ByRef objItems() As FTPFile) As SocketError
			Dim Err As SocketError = New SocketError

			Dim BlockSize As Integer = 1024
			Dim BytesRead As Integer

			Try
				If (m_bPassive = False) Then
					'En este caso es cuando la IP es dinámica, "Listen/Accept".
					Dim objEscucha As Socket = m_clientSocket
					m_clientSocket = objEscucha.Accept()
					objEscucha.Close()
				End If

				Dim buff(BlockSize) As Byte
				Dim DataBuff As String = ""

				'Loop until we received empty byte(s) - The last packet will always contain 0 bytes
				Do
					'Read the contents of the listing
					BytesRead = m_clientSocket.Receive(buff)

					If (BytesRead > 0) Then
						' The whole listing is kept in memory and parsed only after the connection
						' closes, so a line split across two reads is joined again. Latin-1 keeps
						' each byte as one character, so a name goes back to the server as the same bytes.
						DataBuff &= Encoding.GetEncoding("iso-8859-1").GetString(buff, 0, BytesRead)
					End If
				Loop While BytesRead > 0

				Err = ParseDirList(DataBuff, objItems, CurrentFTPDir)
			Catch ex As Exception
				Err.Publish(ex, Nothing)
			End Try

			Return Err
		End Function

		Private Function ParseDirList(ByVal DirList As String, _
									  ByRef objItems() As FTPFile, _
									  ByVal CurrentFTPDirectory As String) As SocketError
			Dim Err As SocketError = New SocketError
			' objItems is reset, so an empty listing hands back Nothing rather than an empty
			' array. Callers must test for Nothing.
			If Not (objItems Is Nothing) Then
				objItems = Nothing
			End If

			Dim i As Integer
			Dim lTotItems As Integer
			Dim strDateParts() As String

			If DirList.Length = 0 Then
				Return Err
			End If

			Try
				' Lines are split on LF only. The Trim on each line removes the CR of CRLF
				' listings.
				Dim strLines() As String = DirList.Split(ControlChars.Lf)
				Dim strTokens() As String

				' Loop through each lines...
				For i = 0 To strLines.Length - 1
					' Splitting on single spaces gives empty tokens for runs of spaces. Dropping
					' them keeps each field at a fixed token index.
					strTokens = RemoveRedundantItems(strLines(i).Trim.Split(" "c))
					Dim strDate As String
					' A comma separated listing may display MMM in different
					' positions.  This code joins the trailing tokens into the name.

					If (strTokens.Length > 9) Then
						' A name with spaces is rejoined into token 8. For example, "... May 29
						' 15:22 my file.zip" gives 10 tokens, and token 8 becomes "my file.zip".
						' Runs of spaces inside the name collapse to one.
						strTokens(8) = String.Join(" ", strTokens, 8, (strTokens.Length - 8))
						ReDim Preserve strTokens(8)
					End If

					If (strTokens.Length = 9) Then
						'FILE
						' Resize array to hold items
						ReDim Preserve objItems(lTotItems)
						Dim strTime() As String

						' Split time into minutes ad hours.
						' strTokens(8)...this is for a full ftp listing. #99df.zip    7525    ftp        ftp     7525    May 29 15:22   99df.zip
						If (strTokens(7).IndexOf(":") >= 0) Then
							' A token such as "15:22" carries no year: the date is this year's, or last
							' year's if it is still to come. Otherwise token 7 is the year and the time is 00:00.
							strTime = strTokens(7).Split(":"c)
							strDate = Now.Year.ToString
							If MonthToNumber(strTokens(5)) * 100 + Int32.Parse(strTokens(6)) > Now.Month * 100 + Now.Day Then strDate = (Now.Year - 1).ToString
						Else
							'STRANGE FTP
							strTime = New String() {"0", "0"}
							strDate = strTokens(7)
						End If
						' For 9 tokens: 0 is permissions, 2 is owner, 3 is group, 4 is size, 5 is
						' month, 6 is day, 7 is time or year, and 8 is the name. A leading 'd' in
						' token 0 marks a directory.
						Dim d As New DateTime(Int32.Parse(strDate), MonthToNumber(strTokens(5)), Int32.Parse(strTokens(6)), Int32.Parse(strTime(0)), Int32.Parse(strTime(1)), 0)
						' Add to collection...
						objItems(lTotItems) = New FTPFile(strTokens(8), Int64.Parse(strTokens(4)), strTokens(2), strTokens(3), strTokens(0).Substring(1), d, (strTokens(0).ToLower.Chars(0) = "d"c), CurrentFTPDirectory)
						RaiseEvent ListadoFichero(objItems(lTotItems))
						lTotItems += 1
					End If

					If (strTokens.Length = 4) Then
						'DIR
						ReDim Preserve objItems(lTotItems)
						' For 4 tokens: MM-DD-YY date, hh:mm time with an AM/PM suffix, "<DIR>" or
						' size, and name. Lines with any other token count, such as totals or
						' blank lines, are skipped.
						strDateParts = strTokens(0).Split("-"c)

						' Get a four-digit year from a date like this: 05-24-80 (1980) or 05-24-1980
						strDate = Globalization.CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(Int32.Parse(strDateParts(2))).ToString
						' Example: 1999/05/14 09:23PM
						Dim strTime() As String

						' Format 05:08PM
						strTime = strTokens(1).Split(":"c)
						' Keeps two characters of the minutes; an AM/PM suffix turns the hour into 0-23.
						strTime(1) = strTime(1).Substring(0, 2)
						If strTokens(1).ToUpper.EndsWith("AM") Then strTime(0) = (Int32.Parse(strTime(0)) Mod 12).ToString
						If strTokens(1).ToUpper.EndsWith("PM") Then strTime(0) = (Int32.Parse(strTime(0)) Mod 12 + 12).ToString

						Dim d As New DateTime(Int32.Parse(strDate), Int32.Parse(strDateParts(0)), Int32.Parse(strDateParts(1)), Int32.Parse(strTime(0)), Int32.Parse(strTime(1)), 0)
						' Add to collection...
						If (strTokens(2).ToUpper = "<DIR>") Then
							objItems(lTotItems) = New FTPFile(strTokens(3), 0, strTokens(2), "", "", d, True, CurrentFTPDirectory)
						Else
							objItems(lTotItems) = New FTPFile(strTokens(3), Int64.Parse(strTokens(2)), 0, "", "", d, False, CurrentFTPDirectory)
						End If
						RaiseEvent ListadoFichero(objItems(lTotItems))
						lTotItems += 1
					End If
				Next

				' Array.Sort uses FTPFile's own comparison and throws if FTPFile has none.
				If (objItems Is Nothing = False) Then
					' Sort the collection by filename items
					Array.Sort(objItems)
				End If
			Catch ex As Exception
				' One unparsable line aborts the rest of the listing. Items already stored stay in
				' objItems, because it is passed ByRef.
				Err.Publish(ex, Nothing)
			End Try

			Return Err
		End Function

		' Return 1-12 based on a string from 1 to 12 or one among the following:
		' jan feb mar apr abr(Spanish) may jun jul aug ago(Spanish) sep oct nov dec dic(Spanish)
		Private Function MonthToNumber(ByVal Input As String) As Integer
			Select Case Input.ToLower
				Case ("jan")             ' 01 = January
					Return 1
				Case ("ene")             ' 01 = Enero (Spanish)
					Return 1
				Case ("feb")             ' 02 = February
					Return 2
				Case ("mar")             ' 03 = March
					Return 3
				Case ("apr")             ' 04 = April
					Return 4
				Case ("abr")             ' 04 = April (Spanish)
					Return 4
				Case ("may")             ' 05 = May
					Return 5
				Case ("jun")             ' 06 = June
					Return 6
				Case ("jul")             ' 07 = July
					Return 7
				Case ("aug")             ' 08 = August
					Return 8
				Case ("ago")             ' 08 = Agosto (Spanish)
					Return 8
				Case ("sep")             ' 09 = September
					Return 9
				Case ("oct")             ' 10 = October
					Return 10
				Case ("nov")             ' 11 = November
					Return 11
				Case ("dec")             ' 12 = December
					Return 12
				Case ("dic")             ' 12 = December (Spanish)
					Return 12
				Case Else
					' Numeric months are parsed directly. Unknown names throw FormatException,
					' which ParseDirList catches.
					Return Int32.Parse(Input)
			End Select
		End Function

		' Transform a INPUT in chars delimited by the char 32.  Any '' item is TRIM-ed.
		Private Function RemoveRedundantItems(ByVal Input() As String) As String()
			Dim i, idx As Integer
			Dim Result(Input.Length - 1) As String

			For i = 0 To (Input.Length - 1)
				If (Input(i) <> "") Then
					Result(idx) = Input(i)
					idx += 1
				End If
			Next

			' When every token is empty, for example on a blank line, ReDim to -1 yields a
			' zero-length array.
			ReDim Preserve Result(idx - 1)
			Return Result
		End Function

		''' <summary>
		''' Cierre de la conexión
		''' </summary>
		Public Function Close() As SocketError
			m_clientSocket.Close()

			' Always returns Nothing. An exception from Close is not caught here.
			Return Nothing
		End Function


	End Class
End Namespace
