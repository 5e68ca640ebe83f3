' Reads, writes and computes quote margin data kept as namespaced XML and checked against a schema
' embedded in the class. Loading first makes sure the file exists by saving an empty document
' there, then loads and validates it and copies the elements into a QuoteMarginDocument through
' namespace-prefixed XPath. Saving builds the DOM in the same namespace, validates it before
' anything is written and creates the target folder. BuildQuoteMargin pairs each quote sales line
' with the custom solution of the same component id and works out cost, sales total and margin
' percent for each line. Load and save both fall back to QuoteMargin.xml in the add-in's working
' folder when no path is given.
Imports System
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Public Class QuoteMarginManager

    Private Const QuoteMarginNamespace As String = "http://www.example.com/QuoteMargin"
    ''' <summary>
    ''' Load and Save both use this schema. Because elementFormDefault is qualified, every child
    ''' element sits in the QuoteMargin namespace, so CreateElement and the XPath queries both use
    ''' it. Line has minOccurs 0, so a document with no lines is valid.
    ''' </summary>
    Private Const QuoteMarginSchemaText As String = _
        "<?xml version=""1.0"" encoding=""utf-8""?>" & _
        "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""" & _
        " targetNamespace=""http://www.example.com/QuoteMargin""" & _
        " xmlns=""http://www.example.com/QuoteMargin"" elementFormDefault=""qualified"">" & _
        "<xs:element name=""QuoteMargin"">" & _
        "<xs:complexType>" & _
        "<xs:sequence>" & _
        "<xs:element name=""QuoteId"" type=""xs:string"" />" & _
        "<xs:element name=""CalculatedUtc"" type=""xs:dateTime"" />" & _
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
        "<xs:element name=""UnitCost"" type=""xs:decimal"" />" & _
        "<xs:element name=""LaborCost"" type=""xs:decimal"" />" & _
        "<xs:element name=""TotalCost"" type=""xs:decimal"" />" & _
        "<xs:element name=""SalesTotal"" type=""xs:decimal"" />" & _
        "<xs:element name=""MarginPercent"" type=""xs:decimal"" />" & _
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

    Public Function LoadQuoteMargin(Optional ByVal filePath As String = Nothing) As QuoteMarginDocument

        Dim resolvedPath As String = ResolveFilePath(filePath)
        ' A missing file is first created as an empty, schema-valid document, so a first load
        ' returns an empty QuoteMarginDocument instead of failing.
        EnsureFileExists(resolvedPath)

        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(resolvedPath)

        ' Validate checks against xmlDoc.Schemas, so the schema has to be added first; the
        ' callback throws on the first issue, so an invalid file stops the load here.
        AddSchema(xmlDoc)
        xmlDoc.Validate(AddressOf ValidationCallback)

        Dim namespaceManager As New XmlNamespaceManager(xmlDoc.NameTable)
        ' XPath 1.0 cannot match namespaced elements without a prefix, so the ns prefix is bound
        ' to the QuoteMargin namespace for every query below.
        namespaceManager.AddNamespace("ns", QuoteMarginNamespace)

        Dim document As New QuoteMarginDocument()
        Dim rootNode As XmlNode = xmlDoc.SelectSingleNode("/ns:QuoteMargin", namespaceManager)
        If rootNode Is Nothing Then
            Return document
        End If

        Dim quoteIdNode = rootNode.SelectSingleNode("ns:QuoteId", namespaceManager)
        If quoteIdNode IsNot Nothing Then
            document.QuoteId = quoteIdNode.InnerText
        End If

        Dim calculatedUtcNode = rootNode.SelectSingleNode("ns:CalculatedUtc", namespaceManager)
        If calculatedUtcNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(calculatedUtcNode.InnerText) Then
            ' RoundtripKind keeps the Kind written by the "o" format, so a value saved with a Z
            ' suffix comes back as Utc instead of being converted to local time.
            document.CalculatedUtc = DateTime.Parse(calculatedUtcNode.InnerText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End If

        Dim currencyNode = rootNode.SelectSingleNode("ns:Currency", namespaceManager)
        If currencyNode IsNot Nothing Then
            document.Currency = currencyNode.InnerText
        End If

        For Each lineNode As XmlNode In rootNode.SelectNodes("ns:Lines/ns:Line", namespaceManager)
            Dim line As New QuoteMarginLine()
            ' Validation has already required every child of Line, so these lookups are not
            ' checked for Nothing; invariant culture matches the xs:int and xs:decimal text forms,
            ' such as 12.50 with a dot.
            line.CS_ComponentID = Integer.Parse(lineNode.SelectSingleNode("ns:CS_ComponentID", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.ComponentName = lineNode.SelectSingleNode("ns:ComponentName", namespaceManager).InnerText
            line.PartNumber = lineNode.SelectSingleNode("ns:PartNumber", namespaceManager).InnerText
            line.Quantity = Integer.Parse(lineNode.SelectSingleNode("ns:Quantity", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.UnitCost = Decimal.Parse(lineNode.SelectSingleNode("ns:UnitCost", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.LaborCost = Decimal.Parse(lineNode.SelectSingleNode("ns:LaborCost", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.TotalCost = Decimal.Parse(lineNode.SelectSingleNode("ns:TotalCost", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.SalesTotal = Decimal.Parse(lineNode.SelectSingleNode("ns:SalesTotal", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            line.MarginPercent = Decimal.Parse(lineNode.SelectSingleNode("ns:MarginPercent", namespaceManager).InnerText, CultureInfo.InvariantCulture)
            document.Lines.Add(line)
        Next

        Return document
    End Function

    Public Sub SaveQuoteMargin(ByVal document As QuoteMarginDocument, Optional ByVal filePath As String = Nothing)
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        Dim resolvedPath As String = ResolveFilePath(filePath)

        Dim xmlDoc As New XmlDocument()
        Dim declaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        xmlDoc.AppendChild(declaration)

        Dim root = xmlDoc.CreateElement("QuoteMargin", QuoteMarginNamespace)
        xmlDoc.AppendChild(root)

        ' CreateElement writes Nothing as empty text, which xs:string accepts, so a document with
        ' no id or currency still validates.
        root.AppendChild(CreateElement(xmlDoc, "QuoteId", document.QuoteId))
        ' The round-trip "o" format is a valid xs:dateTime, even for an unset DateTime written as
        ' year 0001.
        root.AppendChild(CreateElement(xmlDoc, "CalculatedUtc", document.CalculatedUtc.ToString("o", CultureInfo.InvariantCulture)))
        root.AppendChild(CreateElement(xmlDoc, "Currency", document.Currency))

        Dim linesNode = xmlDoc.CreateElement("Lines", QuoteMarginNamespace)
        For Each line In document.Lines
            Dim lineNode = xmlDoc.CreateElement("Line", QuoteMarginNamespace)
            lineNode.AppendChild(CreateElement(xmlDoc, "CS_ComponentID", line.CS_ComponentID.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "ComponentName", line.ComponentName))
            lineNode.AppendChild(CreateElement(xmlDoc, "PartNumber", line.PartNumber))
            lineNode.AppendChild(CreateElement(xmlDoc, "Quantity", line.Quantity.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "UnitCost", line.UnitCost.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "LaborCost", line.LaborCost.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "TotalCost", line.TotalCost.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "SalesTotal", line.SalesTotal.ToString(CultureInfo.InvariantCulture)))
            lineNode.AppendChild(CreateElement(xmlDoc, "MarginPercent", line.MarginPercent.ToString(CultureInfo.InvariantCulture)))
            linesNode.AppendChild(lineNode)
        Next
        root.AppendChild(linesNode)

        ' Validation runs before the directory is created and the file is saved, so a document
        ' that breaks the schema leaves nothing on disk.
        AddSchema(xmlDoc)
        xmlDoc.Validate(AddressOf ValidationCallback)

        Dim directoryPath As String = Path.GetDirectoryName(resolvedPath)
        If Not String.IsNullOrEmpty(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        xmlDoc.Save(resolvedPath)
    End Sub

    Public Function BuildQuoteMargin(ByVal quoteSales As QuoteSalesDocument,
                                     ByVal customSolutions As List(Of CustomSolution),
                                     Optional ByVal laborCostByComponentId As Dictionary(Of Integer, Decimal) = Nothing) As QuoteMarginDocument
        If quoteSales Is Nothing Then
            Throw New ArgumentNullException(NameOf(quoteSales))
        End If

        If customSolutions Is Nothing Then
            Throw New ArgumentNullException(NameOf(customSolutions))
        End If

        ' ToDictionary throws ArgumentException if two solutions share a CS_ComponentID.
        Dim costsByComponent As Dictionary(Of Integer, CustomSolution) =
            customSolutions.ToDictionary(Function(solution) solution.CS_ComponentID)

        Dim result As New QuoteMarginDocument() With {
            .QuoteId = quoteSales.QuoteId,
            .CalculatedUtc = DateTime.UtcNow,
            .Currency = quoteSales.Currency
        }

        For Each line In quoteSales.Lines
            ' Sales lines with no matching custom solution are left out of the result entirely.
            If Not costsByComponent.ContainsKey(line.CS_ComponentID) Then
                Continue For
            End If

            Dim solutionCost As CustomSolution = costsByComponent(line.CS_ComponentID)
            ' The invariant provider governs how a cost held as text is read.
            Dim unitCost = Convert.ToDecimal(solutionCost.ComponentCost, CultureInfo.InvariantCulture)
            ' Labor cost defaults to zero when no dictionary is given or when it has no entry for
            ' this component.
            Dim laborCost = If(laborCostByComponentId IsNot Nothing AndAlso laborCostByComponentId.ContainsKey(line.CS_ComponentID),
                               laborCostByComponentId(line.CS_ComponentID),
                               0D)

            ' Unit and labor cost both count per unit: a unit cost of 10, labor of 2 and a
            ' quantity of 5 give a total cost of 60.
            Dim totalCost = (unitCost + laborCost) * line.Quantity

            Dim salesTotal = line.LineSalesTotal
            ' A zero line total falls back to unit price times quantity, for example 20 x 5 = 100.
            If salesTotal = 0D Then
                salesTotal = line.UnitSalesPrice * line.Quantity
            End If

            Dim marginPercent As Decimal = 0D
            ' With sales of 100 and a cost of 60, the margin is (100 - 60) / 100 x 100 = 40. A
            ' zero sales total leaves the margin at 0 instead of dividing by zero, and a cost
            ' above sales gives a negative margin.
            If salesTotal <> 0D Then
                marginPercent = ((salesTotal - totalCost) / salesTotal) * 100D
            End If

            ' A blank name or part number on the sales line is filled from the custom solution.
            result.Lines.Add(New QuoteMarginLine() With {
                .CS_ComponentID = line.CS_ComponentID,
                .ComponentName = If(String.IsNullOrWhiteSpace(line.ComponentName), solutionCost.ComponentName, line.ComponentName),
                .PartNumber = If(String.IsNullOrWhiteSpace(line.PartNumber), solutionCost.PartNumber, line.PartNumber),
                .Quantity = line.Quantity,
                .UnitCost = unitCost,
                .LaborCost = laborCost,
                .TotalCost = totalCost,
                .SalesTotal = salesTotal,
                .MarginPercent = marginPercent
            })
        Next

        Return result

    End Function

    Private Function ResolveFilePath(ByVal filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) Then
            ' With no path given, the file lives in the add-in's working folder under a fixed
            ' name.
            Return Path.Combine(Globals.ThisAddIn.WorkingFolder, "QuoteMargin.xml")
        End If
        Return filePath
    End Function

    Private Sub EnsureFileExists(ByVal filePath As String)
        If File.Exists(filePath) Then Return

        Dim document As New QuoteMarginDocument()
        ' Saving a fresh QuoteMarginDocument writes a file with no lines that passes the schema.
        SaveQuoteMargin(document, filePath)
    End Sub

    Private Sub AddSchema(ByVal xmlDoc As XmlDocument)
        Using schemaReader As New StringReader(QuoteMarginSchemaText)
            ' Errors in the embedded schema itself also go to ValidationCallback and throw.
            Dim schema = XmlSchema.Read(schemaReader, AddressOf ValidationCallback)
            xmlDoc.Schemas.Add(schema)
        End Using
    End Sub

    Private Function CreateElement(ByVal xmlDoc As XmlDocument, ByVal name As String, ByVal value As String) As XmlElement
        Dim element = xmlDoc.CreateElement(name, QuoteMarginNamespace)
        element.InnerText = If(value, String.Empty)
        Return element
    End Function

    Private Sub ValidationCallback(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ' Throws for every event, warnings included, since Severity is not checked; this makes
        ' Validate stop at the first problem.
        Throw New XmlSchemaValidationException(args.Message)
    End Sub

End Class
