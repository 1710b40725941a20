Imports System.Drawing
Imports System.Drawing.Printing

Namespace SollaRio.PrintStuff
Public Class TextPrint
    Inherits PrintDocument

#Region " Vars "

    ''' <summary>
    ''' Characters printed so far, carried between pages.
    ''' </summary>
    Private currentChar As Integer

    Private textFont As Font
    Public Property [Font]() As Font
        Get
            Return textFont
        End Get
        Set(ByVal Value As Font)
            textFont = Value
        End Set
    End Property

    Private m_Text As String
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal Value As String)
            m_Text = Value
        End Set
    End Property
#End Region

    Public Sub New(ByVal Text As String)
        MyBase.New()

        Me.m_Text = Text
    End Sub

    Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
        MyBase.OnBeginPrint(e)

        If Me.textFont Is Nothing Then
            ' BeginPrint runs before any page, so textFont is set before OnPrintPage reads its
            ' Height.
            Me.textFont = New Font("Times New Roman", 12)
        End If
    End Sub

    Protected Overrides Sub OnPrintPage(ByVal e As PrintPageEventArgs)
        Dim charFitted As Integer
        Dim linesFilled As Integer
        Dim rectPrintingArea As New RectangleF()
        Dim areaHeight As Integer
        Dim strRegion As New SizeF()

        MyBase.OnPrintPage(e)

        'Zuerst ein paar Variablen initialisieren... 
        Dim pageSett As Printing.PageSettings = DefaultPageSettings
        ' PaperSize keeps its portrait dimensions even when Landscape is set, which is why the
        ' values are swapped further down.
        Dim areaToPrintHeigth As Integer = pageSett.PaperSize.Height - pageSett.Margins.Top - pageSett.Margins.Bottom
        Dim areaToPrintWidth As Integer = pageSett.PaperSize.Width - pageSett.Margins.Left - pageSett.Margins.Right
        Dim printAreaMarginLeft As Integer = pageSett.Margins.Left
        Dim printAreaMarginTop As Integer = pageSett.Margins.Top
        pageSett = Nothing

        'Wenn Ausdruck im Querformat, vertauschen der Werte für Höhe und Breite.
        If DefaultPageSettings.Landscape = True Then
            ' areaHeight serves only as a temporary for the swap. For example, 900 high by 650
            ' wide becomes 650 high by 900 wide.
            areaHeight = areaToPrintHeigth
            areaToPrintHeigth = areaToPrintWidth
            areaToPrintWidth = areaHeight
        End If

        'Anzahl der Linien auf denen der Text pro Seite ausgedruckt werden kann...
        Dim linesPerPage As Integer = Math.Round(areaToPrintHeigth / textFont.Height)

        'Rechteck, in dem Text ausgedruckt wird definieren...
        rectPrintingArea = New RectangleF(printAreaMarginLeft, printAreaMarginTop, areaToPrintWidth, areaToPrintHeigth)

        'StringFormat initialisieren, um auszudrucken was noch in Zeile passt...
        Dim textFormat As StringFormat = New StringFormat(StringFormatFlags.LineLimit)

        'Wert für die Größe der Zeile initailisieren...
        strRegion = New SizeF(areaToPrintWidth, areaToPrintHeigth)

        'Berechnet die Größe des Strings, der in die Zeile passt...
        e.Graphics.MeasureString(
                Mid(m_Text, Me.currentChar + 1),
                textFont,
                strRegion,
                textFormat,
                charFitted,
                linesFilled)

        'Druckt den String...
        e.Graphics.DrawString(
                Mid(m_Text, Me.currentChar + 1),
                textFont,
                Brushes.Black,
                rectPrintingArea,
                textFormat)
        textFormat.Dispose()

        'Und erhöht den Zeichenzähler um die im String enthaltenen Zeichen. 
        'So geht es immer weiter bis alle Seiten gedruckt sind...
        Me.currentChar = Me.currentChar + charFitted
        ' currentChar has moved forward by the characters MeasureString fitted on this page.
        ' HasMorePages True makes the framework call OnPrintPage again.
        If Me.currentChar < Me.m_Text.Length Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False
            ' Reset so that printing the same document again starts at the first character.
            Me.currentChar = 0
        End If

    End Sub

    ''' <summary>
    ''' Mid takes a 1-based start and raises an error on 0, so the first page's start of 0 becomes
    ''' 1. Any other value passes through unchanged.
    ''' </summary>
    Public Function UpgradeZeros(ByVal number As Integer) As Integer
        If number = 0 Then : Return 1
        Else : Return number
        End If
    End Function

End Class
End Namespace
