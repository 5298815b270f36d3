' Stand-in for Excel's COM application, which code reaches with CreateObject("Excel.Application")
' (the ProgId below lets the VB runtime find this class): Workbooks.Open of a CSV text file (Format
' 4 = semicolons, else commas; Local:=True reads dates and numbers in the machine's regional
' settings), one worksheet named after the file (at most 31 characters), Cells/Range with Value
' (Nothing for an empty cell, a Date for a date, a Double for a number and for a time of day, which
' Excel keeps as the day's fraction, else the text) and Interior.Color (no fill: CSV has no colours).
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel
    <ProgId("Excel.Application")>
    Partial Public Class ApplicationClass
        Public ReadOnly Property Workbooks As New Workbooks()

        Public ReadOnly Property Worksheets As List(Of Worksheet)
            Get
                Return If(Workbooks.Opened.Count = 0, New List(Of Worksheet), Workbooks.Opened.Last().Worksheets)
            End Get
        End Property

        Public Sub Quit()
            Workbooks.Opened.Clear()
        End Sub
    End Class

    Partial Public Class Workbooks
        Friend ReadOnly Opened As New List(Of Workbook)

        Public Function Open(Filename As String, Optional Format As Object = Nothing, Optional Local As Object = Nothing) As Workbook
            Dim culture As CultureInfo = If(Local IsNot Nothing AndAlso CBool(Local), CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo("en-US"))
            Dim delimiter As Char = If(Format IsNot Nothing AndAlso CInt(Format) = 4, ";"c, ","c)
            Dim name As String = Path.GetFileNameWithoutExtension(Filename)
            Dim sheet As New Worksheet With {.Name = If(name.Length > 31, name.Substring(0, 31), name)}
            For Each line As String In File.ReadAllLines(Filename)
                sheet.Rows.Add(SplitLine(line, delimiter).Select(Function(t) CellValue(t, culture)).ToArray())
            Next
            Dim book As New Workbook(Me)
            book.Worksheets.Add(sheet)
            Opened.Add(book)
            Return book
        End Function

        Private Shared Function SplitLine(line As String, delimiter As Char) As List(Of String)
            Dim fields As New List(Of String)
            Dim current As New Text.StringBuilder()
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim c As Char = line(i)
                If c = """"c Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then current.Append(c) : i += 1 Else quoted = Not quoted
                ElseIf c = delimiter AndAlso Not quoted Then
                    fields.Add(current.ToString()) : current.Clear()
                Else
                    current.Append(c)
                End If
            Next
            fields.Add(current.ToString())
            Return fields
        End Function

        Private Shared ReadOnly TimeOfDay As New Regex("^\d{1,2}:\d{2}(:\d{2})?$")

        Private Shared Function CellValue(text As String, culture As CultureInfo) As Object
            Dim t As String = text.Trim()
            Dim d As Double, dt As DateTime
            If t = "" Then Return Nothing
            If TimeOfDay.IsMatch(t) Then Return TimeSpan.Parse(t, CultureInfo.InvariantCulture).TotalDays
            If Double.TryParse(t, NumberStyles.Number, culture, d) Then Return d
            If DateTime.TryParse(t, culture, DateTimeStyles.None, dt) Then Return dt
            Return t
        End Function
    End Class

    Partial Public Class Workbook
        Private ReadOnly m_Owner As Workbooks
        Public ReadOnly Property Worksheets As New List(Of Worksheet)

        Friend Sub New(owner As Workbooks)
            m_Owner = owner
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            m_Owner.Opened.Remove(Me)
        End Sub
    End Class

    Partial Public Class Worksheet
        Public Property Name As String
        Friend ReadOnly Rows As New List(Of Object())

        ''' <summary>The cell at row and column (1-based).</summary>
        Public Function Cells(row As Integer, column As Integer) As Range
            Return New Range(Me, row, column, row, column)
        End Function

        ''' <summary>The cells of an A1 address such as "A5:E105".</summary>
        Public Function Range(address As String) As Range
            Dim corners As Integer()() = address.Split(":"c).Select(Function(a) Corner(a)).ToArray()
            Dim last As Integer() = corners(corners.Length - 1)
            Return New Range(Me, corners(0)(0), corners(0)(1), last(0), last(1))
        End Function

        Private Shared Function Corner(a1 As String) As Integer()
            Dim m As Match = Regex.Match(a1.Trim().Replace("$", "").ToUpperInvariant(), "^([A-Z]+)(\d+)$")
            Dim column As Integer = m.Groups(1).Value.Aggregate(0, Function(n, c) n * 26 + (AscW(c) - 64))
            Return {Integer.Parse(m.Groups(2).Value), column}
        End Function

        Friend Function CellValue(row As Integer, column As Integer) As Object
            If row > Rows.Count OrElse column > Rows(row - 1).Length Then Return Nothing
            Return Rows(row - 1)(column - 1)
        End Function
    End Class

    Partial Public Class Range
        Private ReadOnly m_Sheet As Worksheet
        Private ReadOnly m_Top, m_Left, m_Bottom, m_Right As Integer

        Friend Sub New(sheet As Worksheet, top As Integer, left As Integer, bottom As Integer, right As Integer)
            m_Sheet = sheet : m_Top = top : m_Left = left : m_Bottom = bottom : m_Right = right
        End Sub

        Public ReadOnly Property Interior As New Interior()

        ''' <summary>One cell: its value. Several: a 1-based two-dimensional array of them.</summary>
        Public ReadOnly Property Value As Object
            Get
                If m_Top = m_Bottom AndAlso m_Left = m_Right Then Return m_Sheet.CellValue(m_Top, m_Left)
                Dim values As Array = Array.CreateInstance(GetType(Object), {m_Bottom - m_Top + 1, m_Right - m_Left + 1}, {1, 1})
                For r As Integer = m_Top To m_Bottom
                    For c As Integer = m_Left To m_Right
                        values.SetValue(m_Sheet.CellValue(r, c), r - m_Top + 1, c - m_Left + 1)
                    Next
                Next
                Return values
            End Get
        End Property
    End Class

    Partial Public Class Interior
        ''' <summary>The colour of no fill (white).</summary>
        Public ReadOnly Property Color As Integer = &HFFFFFF
    End Class
End Namespace
