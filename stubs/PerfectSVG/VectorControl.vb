' Stand-in for the commercial PerfectSVG SVG component (not served): only the members AppClass and
' AppEngine call. It works on the SVG text with System.Xml; ExportWholeImage draws a plain picture of
' the basic shapes and their labels with System.Drawing.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO

Namespace VectorControl

    ''' <summary>An SVG document: load it, find an element by id, give back its code, export an image.</summary>
    Public Class Document
        Friend Xml As New XmlDocument()

        Public Sub New()
            Xml.PreserveWhitespace = True
        End Sub

        ''' <summary>Loads the SVG file at path.</summary>
        Public Sub Load(ByVal path As String)
            Using s As New FileStream(path, FileMode.Open, FileAccess.Read)
                Xml.Load(s)
            End Using
        End Sub

        ''' <summary>Loads SVG text.</summary>
        Public Sub LoadXml(ByVal svg As String)
            Xml.LoadXml(svg)
        End Sub

        ''' <summary>The element whose id attribute is id, or Nothing.</summary>
        Public Function GetElementByID(ByVal id As String) As VectorElement
            For Each e As XmlElement In Xml.GetElementsByTagName("*")
                If e.GetAttribute("id") = id Then Return New VectorElement(e)
            Next
            Return Nothing
        End Function

        ''' <summary>The document's SVG text.</summary>
        Public ReadOnly Property Code() As String
            Get
                Return Xml.OuterXml
            End Get
        End Property

        ''' <summary>Draws the whole drawing (rect, circle, ellipse, line, polyline, polygon, text, and each
        ''' shape's labelText) and saves it at path, in the format its extension names (GIF by default).</summary>
        Public Sub ExportWholeImage(ByVal path As String)
            Dim root As XmlElement = Xml.DocumentElement
            Dim w As Single = Num(root.GetAttribute("width"), 0), h As Single = Num(root.GetAttribute("height"), 0)
            Dim box() As String = root.GetAttribute("viewBox").Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If w <= 0 AndAlso box.Length = 4 Then w = Num(box(2), 0)
            If h <= 0 AndAlso box.Length = 4 Then h = Num(box(3), 0)
            If w <= 0 Then w = 400
            If h <= 0 Then h = 300
            Using bmp As New Bitmap(CInt(Math.Ceiling(w)), CInt(Math.Ceiling(h)))
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    For Each e As XmlElement In root.GetElementsByTagName("*")
                        Draw(g, e)
                    Next
                End Using
                Dim fmt As ImageFormat = ImageFormat.Gif
                Select Case IO.Path.GetExtension(path).ToLowerInvariant()
                    Case ".png" : fmt = ImageFormat.Png
                    Case ".jpg", ".jpeg" : fmt = ImageFormat.Jpeg
                    Case ".bmp" : fmt = ImageFormat.Bmp
                End Select
                Using s As New FileStream(path, FileMode.Create, FileAccess.Write)
                    bmp.Save(s, fmt)
                End Using
            End Using
        End Sub

        Private Shared Sub Draw(ByVal g As Graphics, ByVal e As XmlElement)
            Dim stroke As Color = Paint(e, "stroke", Color.Black), fill As Color = Paint(e, "fill", Color.Empty)
            Dim at = Function(n As String) Num(e.GetAttribute(n), 0)
            Dim r As RectangleF = RectangleF.Empty
            Using pen As New Pen(If(stroke.IsEmpty, Color.Transparent, stroke), Math.Max(1, Num(e.GetAttribute("stroke-width"), 1)))
                Select Case e.LocalName
                    Case "rect"
                        r = New RectangleF(at("x"), at("y"), at("width"), at("height"))
                    Case "circle"
                        r = New RectangleF(at("cx") - at("r"), at("cy") - at("r"), 2 * at("r"), 2 * at("r"))
                    Case "ellipse"
                        r = New RectangleF(at("cx") - at("rx"), at("cy") - at("ry"), 2 * at("rx"), 2 * at("ry"))
                    Case "line"
                        g.DrawLine(pen, at("x1"), at("y1"), at("x2"), at("y2"))
                    Case "polyline", "polygon"
                        Dim n() As String = e.GetAttribute("points").Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim pts As New List(Of PointF)
                        For i As Integer = 0 To n.Length - 2 Step 2
                            pts.Add(New PointF(Num(n(i), 0), Num(n(i + 1), 0)))
                        Next
                        If pts.Count > 1 Then
                            If e.LocalName = "polygon" Then g.DrawPolygon(pen, pts.ToArray()) Else g.DrawLines(pen, pts.ToArray())
                        End If
                    Case "text"
                        Using b As New SolidBrush(If(fill.IsEmpty, Color.Black, fill))
                            g.DrawString(e.InnerText, SystemFonts.DefaultFont, b, at("x"), at("y") - SystemFonts.DefaultFont.Height)
                        End Using
                End Select
                If Not r.IsEmpty Then
                    If Not fill.IsEmpty Then
                        Using b As New SolidBrush(fill)
                            If e.LocalName = "rect" Then g.FillRectangle(b, r) Else g.FillEllipse(b, r)
                        End Using
                    End If
                    If e.LocalName = "rect" Then g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height) Else g.DrawEllipse(pen, r)
                    Dim label As String = e.GetAttribute("labelText")
                    If label <> "" Then
                        Dim f As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                        g.DrawString(label, SystemFonts.DefaultFont, Brushes.Black, r, f)
                    End If
                End If
            End Using
        End Sub

        ''' <summary>A paint attribute as a colour: Empty for none, dflt when missing or unreadable.</summary>
        Private Shared Function Paint(ByVal e As XmlElement, ByVal name As String, ByVal dflt As Color) As Color
            Dim v As String = e.GetAttribute(name).Trim()
            If v = "" Then Return dflt
            If v = "none" Then Return Color.Empty
            Try
                Return ColorTranslator.FromHtml(v)
            Catch
                Return dflt
            End Try
        End Function

        Private Shared Function Num(ByVal s As String, ByVal dflt As Single) As Single
            Dim m = System.Text.RegularExpressions.Regex.Match(s, "^\s*-?[0-9.]+")
            Dim v As Single
            If m.Success AndAlso Single.TryParse(m.Value, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return dflt
        End Function
    End Class

    ''' <summary>One element of the document.</summary>
    Public Class VectorElement
        Private ReadOnly m_el As XmlElement

        Friend Sub New(ByVal el As XmlElement)
            m_el = el
        End Sub

        ''' <summary>The attribute's value, or "" when it is missing.</summary>
        Public Function GetAttribute(ByVal name As String) As String
            Return m_el.GetAttribute(name)
        End Function

        Public Sub SetAttribute(ByVal name As String, ByVal value As String)
            m_el.SetAttribute(name, value)
        End Sub
    End Class

    ''' <summary>The viewer control: holds one document, loaded from SVG text. The document stays
    ''' readable after Dispose.</summary>
    Public Class VectorControl
        Implements IDisposable

        Private m_doc As New Document()

        Public Sub LoadSVG(ByVal svg As String)
            m_doc = New Document()
            m_doc.LoadXml(svg)
        End Sub

        Public ReadOnly Property Document() As Document
            Get
                Return m_doc
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
