' Describes one column of a fixed-width record and converts its values between .NET values and the
' fixed-width text. FormatToString turns a value into text exactly the column's width, and
' StringToFormat turns a field's text back into a value, or into a per-type placeholder when the
' field is empty. Both pick a shared helper for dates, decimals or integers from the column's
' DbType. The helpers read and write dates, decimals and month names through one shared en-US
' culture, so the text does not depend on the machine's settings.
Imports System.Globalization

Namespace Intersoft.Database

	''' <summary>
	''' Definición de una columna de un fichero de ancho fijo
	''' </summary>
	Public Class CFileColumn
		Implements ICloneable

		''' <summary>
		''' Inside this class the index is used only to name the column in exception messages.
		''' </summary>
		Protected m_Index As Integer
		''' <summary>
		''' Only stored, exposed and copied by Clone here; none of the conversions read it.
		''' </summary>
		Protected m_Posicion As Integer
		''' <summary>
		''' The width drives padding and truncation, picks the date format in FechaToString, and
		''' decides whether StringToFormat reads a DateTime with its time (any width but 10).
		''' </summary>
		Protected m_Ancho As Integer
		Private m_Tipo As DbType
		Protected m_Default As String
		Protected m_Obligatorio As Boolean
		''' <summary>
		''' Chooses which side Alinear pads with spaces: Izquierda pads on the right, Derecha on the
		''' left.
		''' </summary>
		Protected m_Align As eAlineacion
		' The files' culture: English month names, "/" in dates and "." as the decimal point,
		' whatever the machine's culture.
		Private Shared ReadOnly m_Cultura As CultureInfo = CultureInfo.GetCultureInfo("en-US")

		Public Enum eAlineacion
			Izquierda
			Derecha
		End Enum

#Region "Propiedades"

		Public ReadOnly Property Index() As Integer
			Get
				Return m_Index
			End Get
		End Property

		Public ReadOnly Property Posicion() As Integer
			Get
				Return m_Posicion
			End Get
		End Property

		Public ReadOnly Property Ancho() As Integer
			Get
				Return m_Ancho
			End Get
		End Property

		Public ReadOnly Property Tipo() As DbType
			Get
				Return m_Tipo
			End Get
		End Property

		''' <summary>
		''' Date and DateTime both map to System.DateTime; the five listed types and any other
		''' DbType throw, naming the column index.
		''' </summary>
		Public ReadOnly Property [Type]() As System.Type
			Get
				Select Case m_Tipo
					Case DbType.DateTime
						Return System.Type.GetType("System.DateTime")
					Case DbType.Date
						Return System.Type.GetType("System.DateTime")
					Case DbType.Decimal
						Return System.Type.GetType("System.Decimal")
					Case DbType.Double
						Return System.Type.GetType("System.Double")
					Case DbType.Int32
						Return System.Type.GetType("System.Int32")
					Case DbType.String
						Return System.Type.GetType("System.String")
					Case DbType.Guid, DbType.Int16, DbType.Int64, DbType.SByte, DbType.Single
						Throw New Exception("Tipo no sosportado para la columna: '" & CStr(m_Index) & "'")
					Case Else
						Throw New Exception("Tipo no sosportado para la columna: '" & CStr(m_Index) & "'")
				End Select
			End Get
		End Property

		Public ReadOnly Property ValorPorDefecto() As String
			Get
				Return m_Default
			End Get
		End Property

		Public ReadOnly Property Obligatorio() As Boolean
			Get
				Return m_Obligatorio
			End Get
		End Property

		Public ReadOnly Property Alineacion() As eAlineacion
			Get
				Return m_Align
			End Get
		End Property

#End Region

#Region "Constructores"

		''' <summary>
		''' The defaults give a left-aligned, optional String column with an empty default; none of
		''' the values is checked here.
		''' </summary>
		Public Sub New(ByVal Index As Integer, ByVal Posicion As Integer, ByVal Ancho As Integer, Optional ByVal Tipo As DbType = DbType.String, Optional ByVal Obligatorio As Boolean = False, Optional ByVal Defecto As String = "", Optional ByVal Align As eAlineacion = eAlineacion.Izquierda)
			m_Index = Index
			m_Posicion = Posicion
			m_Tipo = Tipo
			m_Ancho = Ancho
			m_Obligatorio = Obligatorio
			m_Default = Defecto
			m_Align = Align
		End Sub

#End Region

#Region "Métodos"

		''' <summary>
		''' PadRight and PadLeft never shorten, so text already as wide as the column or wider comes
		''' back unchanged, and FormatToString cuts it afterwards.
		''' </summary>
		Protected Function Alinear(ByVal Texto As String) As String
			Dim strResult As String = Nothing

			Select Case m_Align
				Case eAlineacion.Izquierda
					strResult = Texto.PadRight(m_Ancho)
				Case eAlineacion.Derecha
					strResult = Texto.PadLeft(m_Ancho)
			End Select

			Return strResult
		End Function

		''' <summary>
		''' Nothing gives an empty result, or throws if the column is required, and that is then
		''' padded to the width. For example, Int32 42 in a right-aligned column of width 8 gives "
		''' 42". Double values pass through CDec and are written like decimals.
		''' </summary>
		Public Function FormatToString(ByVal Value As Object) As String
			Dim strResult As String = ""

			If Not (Value Is Nothing) Then
				Select Case m_Tipo
					Case DbType.DateTime
						strResult = FechaToString(CDate(Value), Ancho)
					Case DbType.Date
						strResult = FechaToString(CDate(Value), Ancho)
					Case DbType.Decimal
						strResult = DecimalToString(CDec(Value))
					Case DbType.Double
						strResult = DecimalToString(CDec(Value))
					Case DbType.Int32
						strResult = Int32ToString(CInt(Value))
					Case DbType.String
						strResult = Value.ToString()
					Case DbType.Guid, DbType.Int16, DbType.Int64, DbType.SByte, DbType.Single
						Throw New Exception("Tipo no soportado para la columna: '" & CStr(m_Index) & "'")
					Case Else
						Throw New Exception("Tipo no soportado para la columna: '" & CStr(m_Index) & "'")
				End Select
			ElseIf m_Obligatorio Then
				Throw New Exception("Se debe especificar un valor para la columna: '" & CStr(m_Index) & "'")
			End If

			' Values longer than the column are cut to its width, as the record stores them.
			If strResult.Length <> m_Ancho Then
				' For example, "ABCDEFGHIJ" in a left-aligned column of width 8 comes back
				' unchanged from Alinear and is cut to "ABCDEFGH".
				strResult = Alinear(strResult).Substring(0, m_Ancho)
			End If

			Return strResult
		End Function

		''' <summary>
		''' Value must not be Nothing, since its Length is read first. String fields are padded to
		''' the width, not trimmed. A Date column is always read without a time.
		''' </summary>
		Public Function StringToFormat(ByVal Value As String, Optional ByVal ChequearRequerido As Boolean = True) As Object
			Dim objResult As Object

			If Value.Length > 0 Then
				Select Case m_Tipo
					Case DbType.DateTime
						If m_Ancho = 10 Then
							objResult = StringToFecha(Value, False)
						Else
							objResult = StringToFecha(Value, True)
						End If
					Case DbType.Date
						objResult = StringToFecha(Value, False)
					Case DbType.Decimal
						objResult = StringToDecimal(Value)
					Case DbType.Double
						objResult = StringToDecimal(Value)
					Case DbType.Int32
						objResult = StringToInt32(Value)
					Case DbType.String
						objResult = Alinear(Value)
					Case DbType.Guid, DbType.Int16, DbType.Int64, DbType.SByte, DbType.Single
						Throw New Exception("Tipo no soportado para la columna: '" & CStr(m_Index) & "'")
					Case Else
						Throw New Exception("Tipo no soportado para la columna: '" & CStr(m_Index) & "'")
				End Select
			Else
				' Passing False for ChequearRequerido lets an empty required field through, and it
				' gets the same placeholder as an optional one.
				If ChequearRequerido And Obligatorio Then
					Throw New Exception("Se debe especificar un valor para la columna: '" & CStr(m_Index) & "'")
				End If

				' An empty field becomes a type-specific placeholder: DateTime.MinValue for dates,
				' -1 for Decimal, Double.MinValue, Int32.MinValue, or a string of spaces the
				' column's width.
				Select Case m_Tipo
					Case DbType.DateTime
						objResult = DateTime.MinValue
					Case DbType.Date
						objResult = DateTime.MinValue
					Case DbType.Decimal
						objResult = Decimal.MinusOne
					Case DbType.Double
						objResult = Double.MinValue
					Case DbType.Int32
						objResult = Int32.MinValue
					Case DbType.String
						objResult = Alinear("")
					Case DbType.Guid, DbType.Int16, DbType.Int64, DbType.SByte, DbType.Single
						Throw New Exception("Tipo no soportado para la columna: '" & CStr(m_Index) & "'")
					Case Else
						Throw New Exception("Tipo no soportado para la columna: '" & CStr(m_Index) & "'")
				End Select
			End If

			Return objResult
		End Function

		Public Shared Function FechaToString(ByVal Fecha As DateTime, ByVal Ancho As Integer) As String
			' Only widths 10, 16 and 19 have a format; every other width throws, including those
			' listed on the first error branch.
			Select Case Ancho
				Case 10
					' "/" in a custom format is the culture's date separator, so the files' culture
					' is passed. For example, 29 May 2001 15:22 at width 16 gives "2001/05/29 15:22".
					Return Fecha.ToString("yyyy/MM/dd", m_Cultura)
				Case 16
					Return Fecha.ToString("yyyy/MM/dd HH:mm", m_Cultura)
				Case 19
					Return Fecha.ToString("yyyy/MM/dd HH:mm:ss", m_Cultura)
				Case 11, 13, 14, 15, 17, 18
					Throw New Exception("El ancho de la columna de Fecha/Hora tiene un valor no soportado: " & CStr(Ancho))
				Case Else
					Throw New Exception("El ancho de la columna de Fecha/Hora tiene un valor no soportado: " & CStr(Ancho))
			End Select
		End Function

		Public Shared Function DecimalToString(ByVal Val As Decimal) As String
			' The separator and ToString both come from the files' culture, whose decimal point is
			' ".". CChar keeps only the first character.
			Dim chrSeparador As Char = CChar(m_Cultura.NumberFormat.CurrencyDecimalSeparator)

			' With the en-US culture the separator is ".", so the first branch runs. For example,
			' 1234.50D gives "1234.50": the decimal's scale is kept and there is no grouping.
			If chrSeparador = "." Then
				Return Val.ToString(m_Cultura)
			Else
				Return Val.ToString().Replace(chrSeparador, ".")
			End If
		End Function

		Public Shared Function Int32ToString(ByVal Val As Integer) As String
			' Uses the machine's culture, with no grouping separators.
			Return Val.ToString()
		End Function

		''' <summary>
		''' Expects year at 0-3, month at 5-6, day at 8-9, hour at 11-12, minutes at 14-15 and
		''' seconds at 17-18; the separators are not checked. The value is rebuilt as "dd-Mon-yyyy
		''' hh:mm[:ss]", so "2001/05/29 15:22" becomes "29-May-2001 15:22", which Convert.ToDateTime
		''' parses under the files' culture.
		''' </summary>
		Public Shared Function StringToFecha(ByVal val As String, ByVal bConHora As Boolean) As DateTime
			' The month is read from characters 5 to 6 before any branch, so every input needs at
			' least seven characters.
			Dim iMes As Integer = Convert.ToInt32(val.Substring(5, 2))
			Dim strFecha As String

			' Without bConHora the time is ignored. With it, the length chooses the parts: over 16
			' characters adds seconds, 11 to 16 adds hours and minutes, and up to 10 gives the
			' date alone.
			If bConHora Then
				If val.Length > 10 Then
					If val.Length > 16 Then
						strFecha = val.Substring(8, 2) & "-" & MonthName(iMes) & "-" & val.Substring(0, 4) & " " & val.Substring(11, 2) & ":" & val.Substring(14, 2) & ":" & val.Substring(17, 2)
					Else
						strFecha = val.Substring(8, 2) & "-" & MonthName(iMes) & "-" & val.Substring(0, 4) & " " & val.Substring(11, 2) & ":" & val.Substring(14, 2)
					End If
				Else
					strFecha = val.Substring(8, 2) & "-" & MonthName(iMes) & "-" & val.Substring(0, 4)
				End If
			Else
				strFecha = val.Substring(8, 2) & "-" & MonthName(iMes) & "-" & val.Substring(0, 4)
			End If

			Return Convert.ToDateTime(strFecha, m_Cultura)
		End Function

		Public Shared Function MonthName(ByVal Month As Integer) As String
			Dim strMes As String = Nothing
			' For en-US this is "en", so the English abbreviations are used. Months 2, 3, 5, 6, 7,
			' 9, 10 and 11 are spelled the same in both languages, so only four months branch on
			' the language.
			Dim strIdioma As String = m_Cultura.TwoLetterISOLanguageName

			' The names are those of the files' culture, English; only English and Spanish are
			' accepted, and any other language throws. A month outside 1 to 12 returns Nothing.
			If strIdioma = "en" Or strIdioma = "es" Then
				Select Case Month
					Case 1
						Select Case strIdioma
							Case "en"
								strMes = "Jan"
							Case "es"
								strMes = "Ene"
							Case Else
								Throw New Exception("CFileColumn::MonthName - Cultura desconocida ('" & strIdioma & "')")
						End Select
					Case 2
						strMes = "Feb"
					Case 3
						strMes = "Mar"
					Case 4
						Select Case strIdioma
							Case "en"
								strMes = "Apr"
							Case "es"
								strMes = "Abr"
							Case Else
								Throw New Exception("CFileColumn::MonthName - Cultura desconocida ('" & strIdioma & "')")
						End Select
					Case 5
						strMes = "May"
					Case 6
						strMes = "Jun"
					Case 7
						strMes = "Jul"
					Case 8
						Select Case strIdioma
							Case "en"
								strMes = "Aug"
							Case "es"
								strMes = "Ago"
							Case Else
								Throw New Exception("CFileColumn::MonthName - Cultura desconocida ('" & strIdioma & "')")
						End Select
					Case 9
						strMes = "Sep"
					Case 10
						strMes = "Oct"
					Case 11
						strMes = "Nov"
					Case 12
						Select Case strIdioma
							Case "en"
								strMes = "Dec"
							Case "es"
								strMes = "Dic"
							Case Else
								Throw New Exception("CFileColumn::MonthName - Cultura desconocida ('" & strIdioma & "')")
						End Select
				End Select
			Else
				Throw New Exception("CFileColumn::MonthName - Cultura desconocida ('" & strIdioma & "')")
			End If

			Return strMes
		End Function

		Public Shared Function StringToDecimal(ByVal Val As String) As Decimal
			' Convert.ToDecimal with the en-US culture accepts surrounding spaces and "," as a
			' group separator. For example, "  1,234.5 " gives 1234.5, so padded fields parse
			' without trimming.
			Dim chrSeparador As Char = CChar(m_Cultura.NumberFormat.CurrencyDecimalSeparator)

			If chrSeparador = "." Then
				Return Convert.ToDecimal(Val, m_Cultura)
			Else
				Return Convert.ToDecimal(Val.Replace(".", chrSeparador))
			End If
		End Function

		Public Shared Function StringToInt32(ByVal Val As String) As Integer
			' Accepts leading and trailing spaces, so a right-aligned field such as "    42" gives
			' 42. A decimal point or a group separator makes it throw.
			Return Convert.ToInt32(Val)
		End Function

		Public Function Clone() As Object Implements ICloneable.Clone
			' All seven values are value types or strings, so the copy and the original share
			' nothing that can be changed.
			Return New CFileColumn(m_Index, m_Posicion, m_Ancho, m_Tipo, m_Obligatorio, m_Default, m_Align)
		End Function

#End Region

	End Class
End Namespace
