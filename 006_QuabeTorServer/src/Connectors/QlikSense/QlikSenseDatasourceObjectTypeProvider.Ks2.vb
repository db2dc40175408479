' Builds the catalogue of ks² extension object kinds that this Qlik Sense type provider
' recognises, as a single private function that returns a freshly built list on every call.
' GetKs2ObjectTypes appends seventeen QlikSenseDatasourceObjectType entries to a local list, one
' per region, and fills each one through a With block on the element just added. Fifteen entries
' describe charts that share the generic type name QsVisualization and the default data-table
' extractor. The last two describe tables, each with its own generic type name, its own data-table
' extractor and an extra simple table extraction feature. Because every entry is created with New
' inside the call, no two calls return the same descriptor instances.
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense
    Partial Friend Class QlikSenseDatasourceObjectTypeProvider
        Inherits DatasourceObjectTypeProvider

#Region "Private methods"

#Region "Ks2"

        ''' <summary>
        ''' Returns one descriptor per ks² object kind, in the order the regions append them: the
        ''' chart entries 01a through 13d Grid first, then Table 01 and Table 03. The result is
        ''' never empty and never Nothing, because every region adds unconditionally and nothing
        ''' branches or filters. Each descriptor pairs an identifying key and a match pattern with
        ''' its extraction facilities, report element types and features. Adding a new kind
        ''' therefore means writing one more complete Add and With block before the Return, with a
        ''' key and pattern not used by any existing entry.
        ''' </summary>
        Private Function GetKs2ObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)

            ' A List lets each region append its entry without knowing the final count in advance;
            ' after all seventeen regions have run, Count is 17.
            Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

#Region "Chart 01a"

            ' The new instance must be added before the With block below, because the block
            ' reaches it only through objectTypes.Last. If the two statements were swapped, the
            ' settings would land on the previous entry, and in this first region Last would throw
            ' on the still empty list.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            ' Last is the LINQ extension over the list and returns the element appended on the
            ' line above, so every dotted member set up to End With applies to that one new entry.
            With objectTypes.Last

                ' Every key in this list differs from the others, each made of the Qlik Sense and
                ' ks² prefix, the object code and the same _V0001 suffix. A new entry therefore
                ' needs a key that repeats none of these.
                .Key = "QlikSense_ks²_ksChart01a_V0001"
                ' Display name for the entry; all chart entries use the ks² prefix followed by the
                ' chart code, while the table entries add a space before the number.
                .Name = "ks² Chart01a"
                ' Read as a regular expression, the ^ and $ anchors require the whole text to
                ' equal ksChart01a, so for example ksChart01ab or xksChart01a would not match this
                ' entry.
                .Pattern = "^ksChart01a$"
                ' All fifteen chart entries share this generic type name. The two table entries at
                ' the end each name a type of their own, which is what separates the charts from
                ' the tables beside their patterns.
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                ' Together with the grand totals feature, these lines give each chart entry
                ' exactly four features, added in the same order in every chart region.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                ' Features and ExtractionFacilities are used as collections that already exist on
                ' a new instance, since Add is called on them directly and no collection is ever
                ' assigned here.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 02a"

            ' Second chart entry, built exactly like Chart01a; only Key, Name and Pattern change,
            ' each carrying 02a in place of 01a.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            ' Every member access that starts with a dot, up to End With, targets this 02a entry.
            ' A dotted statement placed after End With would not compile, so settings cannot leak
            ' from one region into the next.
            With objectTypes.Last

                ' This key differs from the Chart01a key only in the chart code, which keeps all
                ' keys in the list distinct.
                .Key = "QlikSense_ks²_ksChart02a_V0001"
                .Name = "ks² Chart02a"
                ' Same exact-match rule as Chart01a: ksChart02a matches, while a longer text such
                ' as ksChart02aGrid does not.
                .Pattern = "^ksChart02a$"
                ' After the generic type name, each chart entry gets the same two extraction
                ' facilities, a Graphic one using QlikSenseDefaultGraphicExtractor and a DataTable
                ' one using QlikSenseDefaultDataTableExtractor.
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                ' The report element names assigned above come from an array literal, which VB
                ' evaluates to a new array on every assignment. Each entry therefore holds its own
                ' array, and changing one entry's names can never change another's.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 03a"

            ' Chart03a follows the same template; across all chart entries, the only values that
            ' distinguish one from another are the chart code inside Key, Name and Pattern.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart03a_V0001"
                .Name = "ks² Chart03a"
                ' With the anchors, the text ksChart03a matches, but ksChart03 and ksChart03a2 do
                ' not, because nothing may come before or after the literal code.
                .Pattern = "^ksChart03a$"
                ' In every entry, the DataTable facility receives an empty parameter array rather
                ' than Nothing, while the Graphic facility receives a single name=value string.
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                ' SupportsInitialization is the last feature in each chart entry; each chart
                ' region adds the same four features and no other.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 04a"

            ' Entries appear in ascending chart code order only because the regions are written in
            ' that order; nothing in this function sorts or deduplicates the list before it is
            ' returned.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart04a_V0001"
                .Name = "ks² Chart04a"
                ' Anchored exact match for ksChart04a, following the same rule as the entries
                ' before it.
                .Pattern = "^ksChart04a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 05a"

            ' Chart05a entry; it is appended fifth, so it sits at index 4 of the returned list.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart05a_V0001"
                .Name = "ks² Chart05a"
                ' Only the text ksChart05a matches; a case such as KSCHART05A would not, since the
                ' pattern carries no case-insensitive option of its own.
                .Pattern = "^ksChart05a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                ' As in the other chart regions, the feature list here holds four entries: grand
                ' totals, simple graphic extraction, table dump and initialization.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 06a"

            ' Chart06a entry, sixth in the list and built on the same template as the charts
            ' before it.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart06a_V0001"
                .Name = "ks² Chart06a"
                ' Anchored exact match for ksChart06a.
                .Pattern = "^ksChart06a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 09a"

            ' Chart09a entry; it directly follows Chart06a, so the list holds only the chart codes
            ' written in these regions and none in between.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart09a_V0001"
                .Name = "ks² Chart09a"
                ' Read as a pattern, ksChart07a or ksChart08a would match none of the chart
                ' entries here, since each pattern admits exactly one code.
                .Pattern = "^ksChart09a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 10a"

            ' Chart10a entry, eighth in the list, configured identically to the other charts apart
            ' from its code.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart10a_V0001"
                .Name = "ks² Chart10a"
                ' Anchored exact match for ksChart10a; ksChart1 or ksChart100a would not match.
                .Pattern = "^ksChart10a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 12a"

            ' Chart12a entry, ninth in the list.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart12a_V0001"
                .Name = "ks² Chart12a"
                ' Anchored exact match for ksChart12a.
                .Pattern = "^ksChart12a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 13a"

            ' Chart13a entry; the 13 codes come in pairs, a plain chart followed by a Grid variant
            ' with its own key, name and pattern.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart13a_V0001"
                .Name = "ks² Chart13a"
                ' The trailing $ keeps this entry from also matching ksChart13aGrid: that text
                ' continues past 13a, so it fails here and matches only the Grid entry below.
                .Pattern = "^ksChart13a$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 13a Grid"

            ' Grid variant of Chart13a; apart from the Grid suffix in Key, Name and Pattern, it is
            ' configured exactly like its plain counterpart, including the generic type name and
            ' extractors.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart13aGrid_V0001"
                .Name = "ks² Chart13a Grid"
                ' The anchors keep the two 13a entries apart in both directions: ksChart13aGrid
                ' fails ^ksChart13a$ because text follows 13a, and ksChart13a fails this pattern
                ' because Grid is missing.
                .Pattern = "^ksChart13aGrid$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 13c"

            ' Chart13c entry, the plain chart of the second 13 pair.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart13c_V0001"
                .Name = "ks² Chart13c"
                ' Anchored exact match for ksChart13c; ksChart13cGrid is left to the next entry.
                .Pattern = "^ksChart13c$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 13c Grid"

            ' Grid variant of Chart13c, appended right after its plain counterpart.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart13cGrid_V0001"
                .Name = "ks² Chart13c Grid"
                ' Matches only ksChart13cGrid; the plain ksChart13c matches the previous entry
                ' instead.
                .Pattern = "^ksChart13cGrid$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 13d"

            ' Chart13d entry, the plain chart of the third 13 pair.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart13d_V0001"
                .Name = "ks² Chart13d"
                ' Anchored exact match for ksChart13d.
                .Pattern = "^ksChart13d$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Chart 13d Grid"

            ' Grid variant of Chart13d and the last chart entry; the table entries follow.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksChart13dGrid_V0001"
                .Name = "ks² Chart13d Grid"
                ' Matches only ksChart13dGrid, the longer counterpart of the pattern above.
                .Pattern = "^ksChart13dGrid$"
                .GenericObjectTypeName = "QsVisualization"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                ' This closes the fifteenth and last chart entry, so the list holds fifteen
                ' descriptors at this point.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

#End Region

#Region "Table 01"

            ' From here on, the entries describe tables. They differ from the charts in three
            ' ways: their own generic type name, a table-specific DataTable extractor in place of
            ' the default one, and SupportsSimpleTableExtraction among their features.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksTable01_V0001"
                .Name = "ks² Table 01"
                ' Matches only ksTable01; no chart pattern can match it, since every chart pattern
                ' starts with ksChart.
                .Pattern = "^ksTable01$"
                ' Table 01 carries its own generic type name instead of QsVisualization.
                .GenericObjectTypeName = "QsKs2Table01"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseKs2Table01DataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                ' The Graphic facility above still uses the default graphic extractor with the
                ' same parameter as the charts; only the DataTable extractor is specific to Table
                ' 01.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                ' SupportsSimpleTableExtraction appears only on the two table entries; no chart
                ' entry adds it.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
            End With

#End Region

#Region "Table 03"

            ' Table 03 entry, the seventeenth and last in the list, built on the same template as
            ' Table 01.
            objectTypes.Add(New QlikSenseDatasourceObjectType)

            With objectTypes.Last

                .Key = "QlikSense_ks²_ksTable03_V0001"
                .Name = "ks² Table 03"
                .Pattern = "^ksTable03$"
                ' Like Table 01, this entry has a generic type name of its own, with its
                ' data-table extractor named to match.
                .GenericObjectTypeName = "QsKs2Table03"

                ' Extraction facilities

                ' Graphic
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {
                    "CheckForResolvedNetworkRequests=True"
                }))

                ' DataTable
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseKs2Table03DataTableExtractor",
                                                                                     New String() {}))

                ' Visualization report element types (for report elements)
                .VisualizationReportElementTypeNames = {
                    "ChartReportElement",
                    "TableReportElement"
                }

                ' Features
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                ' As for Table 01, the feature list ends with SupportsSimpleTableExtraction, the
                ' feature that sets the table entries apart from the charts.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
            End With

#End Region

            ' Returns the filled list typed as IEnumerable. The order of its entries is the order
            ' of the regions above, from Chart01a first to Table 03 last.
            Return objectTypes
        End Function

#End Region

#End Region

    End Class
End Namespace
