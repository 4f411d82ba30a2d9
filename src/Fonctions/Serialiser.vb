' Converts any object to and from bytes or files, with BinaryFormatter in SerialiserBinary and
' XmlSerializer in SerialiserXml. The short overloads of SerialiserXml pass Nothing for the
' settings or attribute overrides they lack and forward to the four-argument version, which does
' the work. Exceptions raised inside these methods are caught, passed to TraceApp.Ecrire and not
' rethrown, so byte writers and all readers return Nothing on failure. Readers hand back a plain
' Object that callers cast to the type they expect.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Fonctions

	Public Class SerialiserBinary

		''' <summary>
		''' FileMode.Create truncates any existing NomFichier, and the file is opened only after
		''' Serialize has succeeded; the method returns normally whether or not it worked.
		''' </summary>
		Public Shared Sub Ecrire(ByVal NomFichier As String, ByVal Objet As Object)
			Dim writer As FileStream = Nothing
			Try
				Dim bf As BinaryFormatter = New BinaryFormatter
				' Serialised in memory first, so that a failure leaves the file as it was.
				Dim Memoire As New MemoryStream
				bf.Serialize(Memoire, Objet)
				writer = New FileStream(NomFichier, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
				' WriteTo copies the whole buffer regardless of Memoire's position, which
				' Serialize left at the end.
				Memoire.WriteTo(writer)
			Catch ex As Exception
				TraceApp.Ecrire(ex)
			Finally
				If writer IsNot Nothing Then
					writer.Close()
				End If
			End Try
		End Sub

		Public Shared Function Ecrire(ByVal Objet As Object) As Byte()
			Dim writer As MemoryStream = Nothing
			Try
				Dim bf As BinaryFormatter = New BinaryFormatter
				writer = New MemoryStream
				bf.Serialize(writer, Objet)
			Catch ex As Exception
				TraceApp.Ecrire(ex)
				' No bytes rather than the part written before the error.
				Return Nothing
			Finally
				If writer IsNot Nothing Then
					writer.Close()
				End If
			End Try
			' ToArray still works on a closed MemoryStream, so reading it after the Finally has
			' closed it is valid.
			Return writer.ToArray
		End Function

		''' <summary>
		''' Returns Nothing both when NomFichier does not exist and when deserialisation fails;
		''' FileShare.ReadWrite lets the file be read while another handle has it open for writing.
		''' </summary>
		Public Overloads Shared Function Lire(ByVal NomFichier As String) As Object
			Dim Objet As Object = Nothing
			Dim reader As FileStream = Nothing
			If File.Exists(NomFichier) Then
				Try
					Dim bf As BinaryFormatter = New BinaryFormatter
					reader = New FileStream(NomFichier, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
					Objet = bf.Deserialize(reader)
				Catch ex As Exception
					TraceApp.Ecrire(ex)
				Finally
					If reader IsNot Nothing Then
						reader.Close()
					End If
				End Try
			End If
			Return Objet
		End Function

		''' <summary>
		''' A Nothing array makes the MemoryStream constructor throw, which lands in the Catch and
		''' yields Nothing, as do truncated or foreign bytes.
		''' </summary>
		Public Overloads Shared Function Lire(ByVal Octets() As Byte) As Object
			Dim Objet As Object = Nothing
			Dim reader As MemoryStream = Nothing
			Try
				Dim bf As BinaryFormatter = New BinaryFormatter
				reader = New MemoryStream(Octets)
				Objet = bf.Deserialize(reader)
			Catch ex As Exception
				TraceApp.Ecrire(ex)
			End Try
			Return Objet
		End Function

	End Class

	Public Class SerialiserXml

		Public Overloads Shared Sub Ecrire(ByVal Fichier As String, ByVal Objet As Object)
			Ecrire(Fichier, Objet, Nothing, Nothing)
		End Sub

		Public Overloads Shared Sub Ecrire(ByVal Fichier As String, ByVal Objet As Object, ByVal Options As XmlWriterSettings)
			Ecrire(Fichier, Objet, Options, Nothing)
		End Sub

		Public Overloads Shared Sub Ecrire(ByVal Fichier As String, ByVal Objet As Object, ByVal NouveauxAttributsXml As XmlAttributeOverrides)
			Ecrire(Fichier, Objet, Nothing, NouveauxAttributsXml)
		End Sub

		''' <summary>
		''' Serialises by Objet's runtime type, so a Nothing Objet throws at GetType and the
		''' exception is only traced; NouveauxAttributsXml lets a caller rename or skip members
		''' without editing the class's attributes.
		''' </summary>
		Public Overloads Shared Sub Ecrire(ByVal Fichier As String, ByVal Objet As Object, ByVal Options As XmlWriterSettings, ByVal NouveauxAttributsXml As XmlAttributeOverrides)
			Dim writer As XmlWriter = Nothing
			Try
				Dim xs As XmlSerializer = New XmlSerializer(Objet.GetType, NouveauxAttributsXml)
				Dim xns As XmlSerializerNamespaces = New XmlSerializerNamespaces
				' An empty prefix bound to an empty namespace keeps the serializer from adding its
				' default xsi and xsd declarations to the root element.
				xns.Add("", "")
				' Only the file form indents by default; an Options supplied by the caller is used
				' as given.
				If Options Is Nothing Then
					Options = New XmlWriterSettings
					Options.Indent = True
				End If
				' Serialised in memory first, so that a failure leaves the file as it was.
				Dim Memoire As New MemoryStream
				writer = XmlWriter.Create(Memoire, Options)
				xs.Serialize(writer, Objet, xns)
				' Closing flushes the XmlWriter into Memoire before the bytes are taken, otherwise
				' the array could miss the end of the document; the second Close in the Finally
				' has no further effect.
				writer.Close()
				File.WriteAllBytes(Fichier, Memoire.ToArray())
			Catch ex As Exception
				TraceApp.Ecrire(ex)
			Finally
				If writer IsNot Nothing Then
					writer.Close()
				End If
			End Try
		End Sub

		Public Overloads Shared Function Ecrire(ByVal Objet As Object) As Byte()
			Return Ecrire(Objet, Nothing, Nothing)
		End Function

		Public Overloads Shared Function Ecrire(ByVal Objet As Object, ByVal Options As XmlWriterSettings) As Byte()
			Return Ecrire(Objet, Options, Nothing)
		End Function

		Public Overloads Shared Function Ecrire(ByVal Objet As Object, ByVal NouveauxAttributsXml As XmlAttributeOverrides) As Byte()
			Return Ecrire(Objet, Nothing, NouveauxAttributsXml)
		End Function

		''' <summary>
		''' Unlike the file form, a Nothing Options goes straight to XmlWriter.Create, which then
		''' uses default settings without indentation.
		''' </summary>
		Public Overloads Shared Function Ecrire(ByVal Objet As Object, ByVal Options As XmlWriterSettings, ByVal NouveauxAttributsXml As XmlAttributeOverrides) As Byte()
			Dim writer As MemoryStream = Nothing
			Dim xw As XmlWriter = Nothing
			Try
				Dim xs As XmlSerializer = New XmlSerializer(Objet.GetType, NouveauxAttributsXml)
				Dim xns As XmlSerializerNamespaces = New XmlSerializerNamespaces
				xns.Add("", "")
				writer = New MemoryStream
				xw = XmlWriter.Create(writer, Options)
				xs.Serialize(xw, Objet, xns)
			Catch ex As Exception
				TraceApp.Ecrire(ex)
				' No bytes rather than the part written before the error, or no stream at all.
				Return Nothing
			Finally
				' The XmlWriter is closed first so its buffered output reaches the MemoryStream
				' before ToArray; XmlWriter.Create was not told to close the stream, so it is
				' closed separately.
				If xw IsNot Nothing Then
					xw.Close()
				End If
				If writer IsNot Nothing Then
					writer.Close()
				End If
			End Try
			Return writer.ToArray
		End Function

		Public Overloads Shared Function Lire(ByVal Fichier As String, ByVal TypeObjet As Type) As Object
			Return Lire(Fichier, TypeObjet, Nothing, Nothing)
		End Function

		Public Overloads Shared Function Lire(ByVal Fichier As String, ByVal TypeObjet As Type, ByVal Options As XmlReaderSettings) As Object
			Return Lire(Fichier, TypeObjet, Options, Nothing)
		End Function

		Public Overloads Shared Function Lire(ByVal Fichier As String, ByVal TypeObjet As Type, ByVal NouveauxAttributsXml As XmlAttributeOverrides) As Object
			Return Lire(Fichier, TypeObjet, Nothing, NouveauxAttributsXml)
		End Function

		''' <summary>
		''' A missing file returns Nothing without any call to TraceApp; a root element that does
		''' not match TypeObjet makes Deserialize throw, which also yields Nothing.
		''' </summary>
		Public Overloads Shared Function Lire(ByVal Fichier As String, ByVal TypeObjet As Type, ByVal Options As XmlReaderSettings, ByVal NouveauxAttributsXml As XmlAttributeOverrides) As Object
			Dim Objet As Object = Nothing
			Dim reader As XmlReader = Nothing
			Dim FichierOuvert As FileStream = Nothing
			If File.Exists(Fichier) Then
				Try
					Dim xs As XmlSerializer = New XmlSerializer(TypeObjet, NouveauxAttributsXml)
					' Read access alone, so that a read-only file can be read.
					FichierOuvert = New FileStream(Fichier, FileMode.Open, FileAccess.Read)
					reader = XmlReader.Create(FichierOuvert, Options)
					Objet = xs.Deserialize(reader)
				Catch ex As Exception
					TraceApp.Ecrire(ex)
				Finally
					If reader IsNot Nothing Then
						reader.Close()
					End If
					If FichierOuvert IsNot Nothing Then
						FichierOuvert.Close()
					End If
				End Try
			End If
			Return Objet
		End Function

		Public Overloads Shared Function Lire(ByVal Octets() As Byte, ByVal TypeObjet As Type) As Object
			Return Lire(Octets, TypeObjet, Nothing, Nothing)
		End Function

		Public Overloads Shared Function Lire(ByVal Octets() As Byte, ByVal TypeObjet As Type, ByVal Options As XmlReaderSettings) As Object
			Return Lire(Octets, TypeObjet, Options, Nothing)
		End Function

		Public Overloads Shared Function Lire(ByVal Octets() As Byte, ByVal TypeObjet As Type, ByVal NouveauxAttributsXml As XmlAttributeOverrides) As Object
			Return Lire(Octets, TypeObjet, Nothing, NouveauxAttributsXml)
		End Function

		Public Overloads Shared Function Lire(ByVal Octets() As Byte, ByVal TypeObjet As Type, ByVal Options As XmlReaderSettings, ByVal NouveauxAttributsXml As XmlAttributeOverrides) As Object
			Dim Objet As Object = Nothing
			Dim reader As MemoryStream = Nothing
			Dim xr As XmlReader = Nothing
			Try
				Dim xs As XmlSerializer = New XmlSerializer(TypeObjet, NouveauxAttributsXml)
				reader = New MemoryStream(Octets)
				xr = XmlReader.Create(reader, Options)
				Objet = xs.Deserialize(xr)
			Catch ex As Exception
				TraceApp.Ecrire(ex)
			Finally
				If xr IsNot Nothing Then
					xr.Close()
				End If
				If reader IsNot Nothing Then
					reader.Close()
				End If
			End Try
			Return Objet
		End Function

	End Class

End Namespace
