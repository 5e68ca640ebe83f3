' Persists quote sales data as XML in its own namespace, checked against a schema held in the
' class. LoadQuoteSales creates an empty file when none exists, then loads and validates it and
' maps each element onto a QuoteSalesDocument and its lines. SaveQuoteSales runs the reverse path
' and validates before writing. The shape mirrors QuoteMarginManager, with CreatedUtc in place of
' CalculatedUtc and sales price fields in place of cost and margin fields. A missing path resolves
' to QuoteSales.xml in the add-in's working folder.
Imports System
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Public Class QuoteSalesManager

    Private Const QuoteSalesNamespace As String = "http://www.example.com/QuoteSales"
    ''' <summary>
    ''' Every element must be in the QuoteSales namespace and appear in this exact order, and a
    ''' Lines element with zero Line children is allowed.
    ''' </summary>
    Private Const QuoteSalesSchemaText As String = _
        "<?xml version=""1.0"" encoding=""utf-8""?>" & _
        "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""" & _
        " targetNamespace=""http://www.example.com/QuoteSales""" & _
        " xmlns=""http://www.example.com/QuoteSales"" elementFormDefault=""qualified"">" & _
        "<xs:element name=""QuoteSales"">" & _
        "<xs:complexType>" & _
        "<xs:sequence>" & _
        "<xs:element name=""QuoteId"" type=""xs:string"" />" & _
        "<xs:element name=""CreatedUtc"" type=""xs:dateTime"" />" & _
        "<xs:element name=""Currency"" type=""xs:string"" />" & _
        "<xs:element name=""Lines"">" & _
        "<xs:complexType>" & _
        "<xs:sequence>" & _
        "<xs:element name=""Line"" maxOccurs=""unbounded"" minOccurs=""0"">" & _
        "<xs:complexType>" & _
        "<xs:sequence>" & _
        "<xs:element name=""CS_ComponentID"" type=""xs:int"" />" & _
        "<xs:element name=""ComponentName"" type=""xs:string"" />" & _
        "<xs:element name=""PartNumber"" type=""xs:string"" />" & _
        "<xs:element name=""Quantity"" type=""xs:int"" />" & _
        "<xs:element name=""UnitSalesPrice"" type=""xs:decimal"" />" & _
        "<xs:element name=""LineSalesTotal"" type=""xs:decimal"" />" & _
        "</xs:sequence>" & _
        "</xs:complexType>" & _
        "</xs:element>" & _
        "</xs:sequence>" & _
        "</xs:complexType>" & _
        "</xs:element>" & _
        "</xs:sequence>" & _
        "</xs:complexType>" & _
        "</xs:element>" & _
        "</xs:schema>"

    Public Function LoadQuoteSales(Optional ByVal filePath As String = Nothing) As QuoteSalesDocument

        Dim resolvedPath As String = ResolveFilePath(filePath)
        ' Creating the file when it is absent means a first call yields an empty document instead
        ' of a file-not-found error.
        EnsureFileExists(resolvedPath)

        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(resolvedPath)

        AddSchema(xmlDoc)
        ' The schema is attached before Validate, which checks only against xmlDoc.Schemas; an
        ' invalid file throws XmlSchemaValidationException from the callback.
        xmlDoc.Validate(AddressOf ValidationCallback)

        Dim namespaceManager As New XmlNamespaceManager(xmlDoc.NameTable)
        namespaceManager.AddNamespace("ns", QuoteSalesNamespace)

        Dim document As New QuoteSalesDocument()
        Dim rootNode As XmlNode = xmlDoc.SelectSingleNode("/ns:QuoteSales", namespaceManager)
        ' Returns a blank document when the root QuoteSales element in the namespace is not found.
        If rootNode Is Nothing Then
            Return document
        End If

        Dim quoteIdNode = rootNode.SelectSingleNode("ns:QuoteId", namespaceManager)
        If quoteIdNode IsNot Nothing Then
            document.QuoteId = quoteIdNode.InnerText
        End If

        Dim createdUtcNode = rootNode.SelectSingleNode("ns:CreatedUtc", namespaceManager)
        If createdUtcNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(createdUtcNode.InnerText) Then
            ' Parsing with RoundtripKind preserves the UTC marker written by the "o" format on
            ' save.
            document.CreatedUtc = DateTime.Parse(createdUtcNode.InnerText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End If

        Dim currencyNode = rootNode.SelectSingleNode("ns:Currency", namespaceManager)
        If currencyNode IsNot Nothing Then
            document.Currency = currencyNode.InnerText
        End If

        For Each lineNode As XmlNode In rootNode.SelectNodes("ns:Lines/ns:Line", namespaceManager)
            Dim line As New QuoteSalesLine()
            ' The schema makes each child of Line required, so after validation these nodes are
            ' present; invariant parsing reads the xs:int and xs:decimal text regardless of the
            ' user's locale.
            line.CS_ComponentID = Integer.Parse(lineNode.SelectSingleNode("ns:CS_ComponentID", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.ComponentName = lineNode.SelectSingleNode("ns:ComponentName", namespaceManager).InnerText
            line.PartNumber = lineNode.SelectSingleNode("ns:PartNumber", namespaceManager).InnerText
            line.Quantity = Integer.Parse(lineNode.SelectSingleNode("ns:Quantity", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.UnitSalesPrice = Decimal.Parse(lineNode.SelectSingleNode("ns:UnitSalesPrice", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            ' LineSalesTotal is read as stored, even when it is 0; BuildQuoteMargin treats 0 as
            ' unset and uses unit price times quantity instead.
            line.LineSalesTotal = Decimal.Parse(lineNode.SelectSingleNode("ns:LineSalesTotal", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            document.Lines.Add(line)
        Next

        Return document
    End Function

    Public Sub SaveQuoteSales(ByVal document As QuoteSalesDocument, Optional ByVal filePath As String = Nothing)
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        Dim resolvedPath As String = ResolveFilePath(filePath)

        Dim xmlDoc As New XmlDocument()
        Dim declaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        xmlDoc.AppendChild(declaration)

        Dim root = xmlDoc.CreateElement("QuoteSales", QuoteSalesNamespace)
        xmlDoc.AppendChild(root)

        ' Nothing values become empty text through CreateElement, so unset strings still satisfy
        ' xs:string.
        root.AppendChild(CreateElement(xmlDoc, "QuoteId", document.QuoteId))
        ' The "o" format produces an xs:dateTime that LoadQuoteSales parses back with its Kind
        ' intact.
        root.AppendChild(CreateElement(xmlDoc, "CreatedUtc", document.CreatedUtc.ToString("o", CultureInfo.InvariantCulture)))
        root.AppendChild(CreateElement(xmlDoc, "Currency", document.Currency))

        Dim linesNode = xmlDoc.CreateElement("Lines", QuoteSalesNamespace)
        For Each line In document.Lines
            Dim lineNode = xmlDoc.CreateElement("Line", QuoteSalesNamespace)
            lineNode.AppendChild(CreateElement(xmlDoc, "CS_ComponentID", line.CS_ComponentID.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "ComponentName", line.ComponentName))
            lineNode.AppendChild(CreateElement(xmlDoc, "PartNumber", line.PartNumber))
            lineNode.AppendChild(CreateElement(xmlDoc, "Quantity", line.Quantity.ToString(CultureInfo.InvariantCulture)))
            ' Decimals are written with invariant culture, so the separator is always a dot, as
            ' xs:decimal requires.
            lineNode.AppendChild(CreateElement(xmlDoc, "UnitSalesPrice", line.UnitSalesPrice.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "LineSalesTotal", line.LineSalesTotal.ToString(CultureInfo.InvariantCulture)))
            linesNode.AppendChild(lineNode)
        Next
        root.AppendChild(linesNode)

        AddSchema(xmlDoc)
        ' Checking the built DOM before the directory is created or the file is saved means a
        ' schema error writes nothing.
        xmlDoc.Validate(AddressOf ValidationCallback)

        Dim directoryPath As String = Path.GetDirectoryName(resolvedPath)
        If Not String.IsNullOrEmpty(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        xmlDoc.Save(resolvedPath)
    End Sub

    Private Function ResolveFilePath(ByVal filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) Then
            ' A blank path falls back to a fixed file name in the add-in's working folder.
            Return Path.Combine(Globals.ThisAddIn.WorkingFolder, "QuoteSales.xml")
        End If
        Return filePath
    End Function

    Private Sub EnsureFileExists(ByVal filePath As String)
        If File.Exists(filePath) Then Return

        Dim document As New QuoteSalesDocument()
        ' An empty QuoteSalesDocument serializes to a valid file with no Line elements.
        SaveQuoteSales(document, filePath)
    End Sub

    Private Sub AddSchema(ByVal xmlDoc As XmlDocument)
        Using schemaReader As New StringReader(QuoteSalesSchemaText)
            ' Problems in the embedded schema text also go through ValidationCallback.
            Dim schema = XmlSchema.Read(schemaReader, AddressOf ValidationCallback)
            xmlDoc.Schemas.Add(schema)
        End Using
    End Sub

    Private Function CreateElement(ByVal xmlDoc As XmlDocument, ByVal name As String, ByVal value As String) As XmlElement
        Dim element = xmlDoc.CreateElement(name, QuoteSalesNamespace)
        element.InnerText = If(value, String.Empty)
        Return element
    End Function

    Private Sub ValidationCallback(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ' No severity check is made, so warnings throw too, and the first issue ends the load or
        ' save.
        Throw New XmlSchemaValidationException(args.Message)
    End Sub

End Class
