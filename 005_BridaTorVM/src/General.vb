' Holds shared application-data paths and helpers that turn data rows into string dictionaries or
' single-row XML and back. ExportToXMLString writes one row as schema-less XML.
' ImportRowFromXMLString reads that XML into a schema copy of a given table, so that table must
' have the same columns as the one exported.
Imports System.Text


Public Module General
    Public Const SNAP_THRESHOLD As Double = 20

    ''' <summary>
    ''' Under the machine-wide common application data folder, so every user of the machine gets the
    ''' same location.
    ''' </summary>
    Public ReadOnly APP_DATA_FOLDER_PATH As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Ralvaria", "BridaTor")
    Public ReadOnly SAMPLE_TEMPLATES_PATH As String = IO.Path.Combine(APP_DATA_FOLDER_PATH, "SampleTemplates.csv")
    Public ReadOnly DEFAULT_LAYOUT_PATH As String = IO.Path.Combine(APP_DATA_FOLDER_PATH, "Default.Layout.xml")
    Public ReadOnly ASSETS_FOLDER_PATH As String = IO.Path.Combine(APP_DATA_FOLDER_PATH, "Assets")
    Public Const DATE_FORMAT = "MM/dd/yyyy"


    ''' <summary>
    ''' Convert a DataRowView to a Dictionary Object
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(ByVal drv As DataRowView) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)

        For i As Integer = 0 To drv.DataView.Table.Columns.Count - 1
            ' Byte arrays become Base64 text; any other value uses ToString, so a DBNull column
            ' maps to an empty string.
            If TypeOf drv.Item(i) Is Byte() Then
                result.Add(drv.DataView.Table.Columns(i).ColumnName, Convert.ToBase64String(drv.Item(i)))
            Else
                result.Add(drv.DataView.Table.Columns(i).ColumnName, drv.Item(i).ToString())
            End If
        Next

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(ByVal dr As DataRow) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)

        For i As Integer = 0 To dr.Table.Columns.Count - 1
            If TypeOf dr.Item(i) Is Byte() Then
                result.Add(dr.Table.Columns(i).ColumnName, Convert.ToBase64String(dr.Item(i)))
            Else
                result.Add(dr.Table.Columns(i).ColumnName, dr.Item(i).ToString())
            End If
        Next

        Return result
    End Function

    Public Function ExportToXMLString(ByVal dr As DataRow) As String
        ' Clone copies only the schema, so the written XML holds just this one row; ImportRow
        ' keeps its values and row state.
        Dim cols = dr.Table.Clone()
        cols.ImportRow(dr)


        Dim result As StringBuilder = New StringBuilder()
        Using writer As IO.StringWriter = New IO.StringWriter(result)
            cols.WriteXml(writer, XmlWriteMode.IgnoreSchema)
        End Using

        Return result.ToString()
    End Function

    Public Function ImportRowFromXMLString(ByVal dt As DataTable, ByVal xml As String) As DataRow
        Dim cols As DataTable = dt.Clone()

        Using reader As IO.StringReader = New IO.StringReader(xml)
            ' DTDs are refused and no resolver is set, so the reader fetches no external
            ' resources.
            Using xmlReader As Xml.XmlReader = System.Xml.XmlReader.Create(reader, New Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing})
                cols.ReadXml(xmlReader)
            End Using
        End Using

        ' Throws if the XML held no row; with several rows, only the first is returned.
        Return cols.Rows(0)
    End Function
End Module
