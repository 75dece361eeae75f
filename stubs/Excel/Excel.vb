' Stand-in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): there is no Excel or COM here.
' It keeps cell values and styles in memory; Workbook.SaveAs writes the workbook as SpreadsheetML 2003 XML.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml

<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    ''' <summary>
    ''' Setting Visible or UserControl only stores the value here; no window opens, unlike Excel.
    ''' </summary>
    Public Property Visible As Boolean
    Public Property UserControl As Boolean
    Public ReadOnly Property Workbooks As Workbooks

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly mApp As Application

    Friend Sub New(app As Application)
        mApp = app
    End Sub

    ''' <summary>
    ''' Template is ignored here, and every workbook starts from the single sheet the Workbook
    ''' constructor adds; in Excel, Template names a file or sheet type that the new workbook is
    ''' based on.
    ''' </summary>
    Public Function Add(Optional Template As Object = Nothing) As Workbook
        Return New Workbook(mApp)
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Application As Application
    Public ReadOnly Property Worksheets As Sheets

    Friend Sub New(app As Application)
        Application = app
        Worksheets = New Sheets()
        Worksheets.Add()
    End Sub

    ''' <summary>Writes every sheet as SpreadsheetML 2003 (one Worksheet element per sheet, styles by name).</summary>
    Public Sub SaveAs(Filename As Object)
        Dim styles As New List(Of String)
        For Each s As Worksheet In Worksheets.mSheets
            For Each st In s.mStyles.Values
                If Not styles.Contains(st) Then styles.Add(st)
            Next
        Next
        Dim settings As New XmlWriterSettings With {.Indent = True}
        Const ns = "urn:schemas-microsoft-com:office:spreadsheet"
        Using w = XmlWriter.Create(CStr(Filename), settings)
            w.WriteStartDocument()
            w.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
            w.WriteStartElement("", "Workbook", ns)
            w.WriteAttributeString("xmlns", "ss", Nothing, ns)
            w.WriteStartElement("", "Styles", ns)
            For i = 0 To styles.Count - 1
                w.WriteStartElement("", "Style", ns)
                w.WriteAttributeString("ss", "ID", ns, "s" & i)
                w.WriteAttributeString("ss", "Name", ns, styles(i))
                If styles(i).StartsWith("Heading") Then
                    ' Built-in heading styles: bold, 15 pt (Heading 1), 13 pt (Heading 2), else 11 pt.
                    w.WriteStartElement("", "Font", ns)
                    w.WriteAttributeString("ss", "Bold", ns, "1")
                    w.WriteAttributeString("ss", "Size", ns, If(styles(i).EndsWith("1"), "15", If(styles(i).EndsWith("2"), "13", "11")))
                    w.WriteEndElement()
                End If
                w.WriteEndElement()
            Next
            w.WriteEndElement()
            For Each s As Worksheet In Worksheets.mSheets
                w.WriteStartElement("", "Worksheet", ns)
                w.WriteAttributeString("ss", "Name", ns, s.Name)
                w.WriteStartElement("", "Table", ns)
                For Each c In s.mWidths
                    w.WriteStartElement("", "Column", ns)
                    w.WriteAttributeString("ss", "Index", ns, c.Key.ToString())
                    w.WriteAttributeString("ss", "Width", ns, c.Value.ToString(CultureInfo.InvariantCulture))
                    w.WriteEndElement()
                Next
                Dim keys As New SortedSet(Of Long)(s.mValues.Keys)
                keys.UnionWith(s.mStyles.Keys)
                Dim lastRow = -1
                For Each k In keys
                    Dim r = CInt(k \ Worksheet.MaxCols), col = CInt(k Mod Worksheet.MaxCols)
                    If r <> lastRow Then
                        If lastRow >= 0 Then w.WriteEndElement()
                        w.WriteStartElement("", "Row", ns)
                        w.WriteAttributeString("ss", "Index", ns, r.ToString())
                        lastRow = r
                    End If
                    w.WriteStartElement("", "Cell", ns)
                    w.WriteAttributeString("ss", "Index", ns, col.ToString())
                    If s.mStyles.ContainsKey(k) Then w.WriteAttributeString("ss", "StyleID", ns, "s" & styles.IndexOf(s.mStyles(k)))
                    Dim v As Object = Nothing
                    If s.mValues.TryGetValue(k, v) Then
                        w.WriteStartElement("", "Data", ns)
                        If TypeOf v Is Boolean Then
                            w.WriteAttributeString("ss", "Type", ns, "Boolean")
                            w.WriteString(If(CBool(v), "1", "0"))
                        ElseIf TypeOf v Is Date Then
                            w.WriteAttributeString("ss", "Type", ns, "DateTime")
                            w.WriteString(CDate(v).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture))
                        ElseIf TypeOf v Is IConvertible AndAlso Not TypeOf v Is String AndAlso Not TypeOf v Is Char Then
                            w.WriteAttributeString("ss", "Type", ns, "Number")
                            w.WriteString(Convert.ToDouble(v).ToString("R", CultureInfo.InvariantCulture))
                        Else
                            w.WriteAttributeString("ss", "Type", ns, "String")
                            w.WriteString(v.ToString())
                        End If
                        w.WriteEndElement()
                    End If
                    w.WriteEndElement()
                Next
                If lastRow >= 0 Then w.WriteEndElement()
                w.WriteEndElement()
                w.WriteEndElement()
            Next
            w.WriteEndElement()
        End Using
    End Sub
End Class

Public Class Sheets
    Friend ReadOnly mSheets As New List(Of Worksheet)
    Private mMade As Integer

    ''' <summary>Adds Count new sheets before Before, after After, or else first; returns the last one added.</summary>
    Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                        Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Worksheet
        Dim n = If(Count Is Nothing OrElse TypeOf Count Is Missing, 1, CInt(Count))
        ' With neither Before nor After, this stub inserts the new sheets at position 0, while
        ' Excel puts them before the active sheet, so the two agree only when the first sheet is
        ' active.
        Dim at = 0
        If TypeOf Before Is Worksheet Then at = mSheets.IndexOf(Before)
        If TypeOf After Is Worksheet Then at = mSheets.IndexOf(After) + 1
        Dim s As Worksheet = Nothing
        For i = 1 To n
            mMade += 1
            s = New Worksheet With {.Name = "Sheet" & mMade}
            mSheets.Insert(at, s)
            at += 1
        Next
        Return s
    End Function

    ''' <summary>A sheet by 1-based position or by name.</summary>
    Default Public ReadOnly Property Item(index As Object) As Worksheet
        Get
            ' A name that no sheet has gives Nothing in this stub, unlike Excel, which raises a
            ' subscript-out-of-range error.
            If TypeOf index Is String Then Return mSheets.Find(Function(s) s.Name = CStr(index))
            Return mSheets(CInt(index) - 1)
        End Get
    End Property
End Class

Public Interface _Worksheet
    Default ReadOnly Property Item(address As String) As Range
End Interface

Public Class Worksheet
    Implements _Worksheet
    Friend Const MaxCols As Long = 16384
    Friend Const MaxRows As Integer = 1048576
    Friend ReadOnly mValues As New Dictionary(Of Long, Object)
    Friend ReadOnly mStyles As New Dictionary(Of Long, String)
    Friend ReadOnly mWidths As New SortedDictionary(Of Integer, Double)

    Public Property Name As String

    Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
        Get
            Return New Range(Me, row, column, row, column)
        End Get
    End Property

    ''' <summary>A range by A1 address, e.g. "B2" or "A1:M1".</summary>
    Public ReadOnly Property Range(address As String) As Range
        Get
            Dim parts = address.Replace("$", "").ToUpperInvariant().Split(":"c)
            Dim a = ParseCell(parts(0)), b = ParseCell(parts(parts.Length - 1))
            Return New Range(Me, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(0), b(0)), Math.Max(a(1), b(1)))
        End Get
    End Property

    ''' <summary>The range between two cells, e.g. Range(Cells(2, 1), Cells(2, 6)).</summary>
    Public ReadOnly Property Range(cell1 As Range, cell2 As Range) As Range
        Get
            Return New Range(Me, Math.Min(cell1.mRow1, cell2.mRow1), Math.Min(cell1.mCol1, cell2.mCol1), Math.Max(cell1.mRow2, cell2.mRow2), Math.Max(cell1.mCol2, cell2.mCol2))
        End Get
    End Property

    Default Public ReadOnly Property Item(address As String) As Range Implements _Worksheet.Item
        Get
            Return Range(address)
        End Get
    End Property

    Private Shared Function ParseCell(a As String) As Integer()
        Dim col = 0, i = 0
        While i < a.Length AndAlso Char.IsLetter(a(i))
            col = col * 26 + (AscW(a(i)) - AscW("A"c) + 1)
            i += 1
        End While
        Return {Integer.Parse(a.Substring(i), CultureInfo.InvariantCulture), col}
    End Function

    Friend Shared Function Key(row As Integer, column As Integer) As Long
        Return row * MaxCols + column
    End Function
End Class

Public Class Range
    Private ReadOnly mSheet As Worksheet
    Friend ReadOnly mRow1, mCol1, mRow2, mCol2 As Integer

    Friend Sub New(sheet As Worksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
        mSheet = sheet : mRow1 = row1 : mCol1 = col1 : mRow2 = row2 : mCol2 = col2
    End Sub

    ''' <summary>
    ''' A write fills every cell of the range (Nothing clears), a one-dimensional array its columns
    ''' from the first element on, as Excel does.
    ''' </summary>
    Public WriteOnly Property Value As Object
        Set(v As Object)
            For r = mRow1 To mRow2
                For c = mCol1 To mCol2
                    ' Cells past the end of a one-dimensional array are cleared here, where Excel
                    ' fills them with #N/A. A two-dimensional array, which Excel spreads over rows
                    ' and columns, makes GetValue with one index throw here.
                    Dim a = TryCast(v, Array), x = If(a Is Nothing, v, If(c - mCol1 < a.Length, a.GetValue(c - mCol1), Nothing))
                    If x Is Nothing Then mSheet.mValues.Remove(Worksheet.Key(r, c)) Else mSheet.mValues(Worksheet.Key(r, c)) = x
                Next
            Next
        End Set
    End Property

    ''' <summary>The style name (e.g. "Heading 3"), set on every cell of the range.</summary>
    Public WriteOnly Property Style As Object
        Set(v As Object)
            For r = mRow1 To mRow2
                For c = mCol1 To mCol2
                    ' Any name is stored here, while Excel refuses a style name that the workbook
                    ' does not define.
                    mSheet.mStyles(Worksheet.Key(r, c)) = CStr(v)
                Next
            Next
        End Set
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(mSheet, 1, mCol1, Worksheet.MaxRows, mCol2)
        End Get
    End Property

    ''' <summary>Sets each column's width to its longest text in the range (about 6 points per character).</summary>
    Public Function AutoFit() As Object
        For c = mCol1 To mCol2
            Dim chars = 0
            For Each kv In mSheet.mValues
                Dim r = CInt(kv.Key \ Worksheet.MaxCols)
                If kv.Key Mod Worksheet.MaxCols = c AndAlso r >= mRow1 AndAlso r <= mRow2 Then
                    chars = Math.Max(chars, Convert.ToString(kv.Value, CultureInfo.InvariantCulture).Length)
                End If
            Next
            If chars > 0 Then mSheet.mWidths(c) = chars * 6 + 6
        Next
        Return True
    End Function
End Class
