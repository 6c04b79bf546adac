' Stand-in for PowerPoint's automation library (Microsoft.Office.Interop.PowerPoint and
' Microsoft.Office.Core). PowerPoint is a host program that this machine does not have, and there is
' no COM, so this plain stand-in holds only what the report code uses. A presentation file is XML:
' <presentation><slide><shape left="36" top="20" width="648" height="60">text</shape>
' <shape alt="IMAGE1" left="36" top="90" width="300" height="200"/></slide>...</presentation>
' A shape's text is its element's text, its alternative text is the alt attribute, and an added
' picture or media object is a shape with a picture or media attribute.
Imports System.Xml
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoFalse
        msoTrue
        msoTriStateMixed
    End Enum

End Namespace

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpWindowState
        ppWindowMinimized
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsDefault = 11
    End Enum

    Public Class Application
        Friend Active As DocumentWindow

        Public Property Visible As MsoTriState
        Public Property WindowState As PpWindowState
        Public ReadOnly Property Presentations As New Presentations(Me)
        Public ReadOnly Property Windows As New DocumentWindows

        Public ReadOnly Property ActiveWindow As DocumentWindow
            Get
                Return Active
            End Get
        End Property

        Public Sub Quit()
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Presentations
        Private ReadOnly App As Application

        Friend Sub New(ByVal App As Application)
            Me.App = App
        End Sub

        ''' <summary>
        ''' Reads the XML file. With a window, the window is added to Windows and made active.
        ''' </summary>
        Public Function Open(ByVal FileName As String, ByVal [ReadOnly] As MsoTriState, ByVal Untitled As MsoTriState, ByVal WithWindow As MsoTriState) As Presentation
            Dim Pres As New Presentation(App, XDocument.Load(FileName))
            If WithWindow = MsoTriState.msoTrue Then
                Dim Window As New DocumentWindow(Pres)
                App.Windows.List.Add(Window)
                Window.Activate()
            End If
            Return Pres
        End Function
    End Class

    Public Class Presentation
        Friend ReadOnly App As Application
        Private ReadOnly Document As XDocument

        Public ReadOnly Property Slides As Slides

        Friend Sub New(ByVal App As Application, ByVal Document As XDocument)
            Me.App = App
            Me.Document = Document
            _Slides = New Slides(Document.Root)
        End Sub

        ''' <summary>
        ''' Writes the same XML. Paragraph breaks (CR) are written as character references, so they
        ''' survive the next load.
        ''' </summary>
        Public Sub SaveAs(ByVal FileName As String, ByVal FileFormat As PpSaveAsFileType, ByVal EmbedTrueTypeFonts As MsoTriState)
            Using Writer = XmlWriter.Create(FileName, New XmlWriterSettings With {.Indent = True, .NewLineHandling = NewLineHandling.Entitize})
                Document.Save(Writer)
            End Using
        End Sub

        ''' <summary>
        ''' Drops the presentation's window.
        ''' </summary>
        Public Sub Close()
            App.Windows.List.RemoveAll(Function(Window) Window.Presentation Is Me)
            If App.Active IsNot Nothing AndAlso App.Active.Presentation Is Me Then
                App.Active = Nothing
            End If
        End Sub
    End Class

    Public Class Slides
        Private ReadOnly Root As XElement

        Friend Sub New(ByVal Root As XElement)
            Me.Root = Root
        End Sub

        ''' <summary>
        ''' The slide element at a 1-based index.
        ''' </summary>
        Default Friend ReadOnly Property Item(ByVal Index As Integer) As XElement
            Get
                Return Root.Elements("slide").ElementAt(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Declared by the report code, which reaches slides through the window's SlideRange.
    ''' </summary>
    Public Class Slide
    End Class

    Public Class DocumentWindows
        Friend ReadOnly List As New List(Of DocumentWindow)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As DocumentWindow
            Get
                Return List(Index - 1)
            End Get
        End Property
    End Class

    Public Class DocumentWindow
        Public ReadOnly Property Presentation As Presentation
        Public ReadOnly Property Selection As New Selection
        Public ReadOnly Property View As View

        Friend Sub New(ByVal Presentation As Presentation)
            _Presentation = Presentation
            _View = New View(Me)
        End Sub

        Public Sub Activate()
            Presentation.App.Active = Me
        End Sub
    End Class

    Public Class View
        Private ReadOnly Window As DocumentWindow

        Friend Sub New(ByVal Window As DocumentWindow)
            Me.Window = Window
        End Sub

        ''' <summary>
        ''' Makes slide Index (1-based) the one that the window's Selection.SlideRange stands for.
        ''' </summary>
        Public Sub GotoSlide(ByVal Index As Integer)
            Window.Selection.Slide = New SlideRange(Window.Selection, Window.Presentation.Slides(Index))
        End Sub
    End Class

    Public Class Selection
        Friend Slide As SlideRange
        Friend Text As TextRange

        Public ReadOnly Property SlideRange As SlideRange
            Get
                Return Slide
            End Get
        End Property

        ''' <summary>
        ''' The text that the last Shape.Select or TextRange.Select selected.
        ''' </summary>
        Public ReadOnly Property TextRange As TextRange
            Get
                Return Text
            End Get
        End Property
    End Class

    Public Class SlideRange
        Private ReadOnly Selection As Selection
        Private ReadOnly Element As XElement

        Friend Sub New(ByVal Selection As Selection, ByVal Element As XElement)
            Me.Selection = Selection
            Me.Element = Element
        End Sub

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Selection, Element)
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Element.ElementsBeforeSelf("slide").Count() + 1
            End Get
        End Property

        ''' <summary>
        ''' Inserts a copy of the slide right after it and returns the copy's range. The window stays
        ''' on this slide.
        ''' </summary>
        Public Function Duplicate() As SlideRange
            Dim Copy As New XElement(Element)
            Element.AddAfterSelf(Copy)
            Return New SlideRange(Selection, Copy)
        End Function
    End Class

    Public Class Shapes
        Private ReadOnly Selection As Selection
        Private ReadOnly Slide As XElement

        Friend Sub New(ByVal Selection As Selection, ByVal Slide As XElement)
            Me.Selection = Selection
            Me.Slide = Slide
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Slide.Elements("shape").Count()
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Shape
            Get
                Return New Shape(Selection, Slide.Elements("shape").ElementAt(Index - 1))
            End Get
        End Property

        Public Function AddPicture(ByVal FileName As String, ByVal LinkToFile As MsoTriState, ByVal SaveWithDocument As MsoTriState, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Return Add(<shape picture=<%= FileName %> left=<%= Left %> top=<%= Top %> width=<%= Width %> height=<%= Height %>/>)
        End Function

        Public Function AddMediaObject(ByVal FileName As String, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Return Add(<shape media=<%= FileName %> left=<%= Left %> top=<%= Top %> width=<%= Width %> height=<%= Height %>/>)
        End Function

        Private Function Add(ByVal Element As XElement) As Shape
            Slide.Add(Element)
            Return New Shape(Selection, Element)
        End Function
    End Class

    Public Class Shape
        Private ReadOnly Selection As Selection
        Private ReadOnly Element As XElement

        Friend Sub New(ByVal Selection As Selection, ByVal Element As XElement)
            Me.Selection = Selection
            Me.Element = Element
        End Sub

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return New TextFrame(New TextRange(Selection, Element, 0, Element.Value.Length))
            End Get
        End Property

        Public ReadOnly Property AlternativeText As String
            Get
                Return If(Element.@alt, "")
            End Get
        End Property

        Public ReadOnly Property Left As Single
            Get
                Return CSng(Element.Attribute("left"))
            End Get
        End Property

        Public ReadOnly Property Top As Single
            Get
                Return CSng(Element.Attribute("top"))
            End Get
        End Property

        Public ReadOnly Property Width As Single
            Get
                Return CSng(Element.Attribute("width"))
            End Get
        End Property

        Public ReadOnly Property Height As Single
            Get
                Return CSng(Element.Attribute("height"))
            End Get
        End Property

        ''' <summary>
        ''' Selects the shape, so that Selection.TextRange is its whole text.
        ''' </summary>
        Public Sub [Select](ByVal Replace As MsoTriState)
            Selection.Text = TextFrame.TextRange
        End Sub
    End Class

    Public Class TextFrame
        Public ReadOnly Property TextRange As TextRange

        Friend Sub New(ByVal TextRange As TextRange)
            _TextRange = TextRange
        End Sub
    End Class

    ''' <summary>
    ''' Length characters of a shape's text from the 0-based Start.
    ''' </summary>
    Public Class TextRange
        Private ReadOnly Selection As Selection
        Private ReadOnly Element As XElement
        Private ReadOnly Start As Integer

        Public ReadOnly Property Length As Integer

        Friend Sub New(ByVal Selection As Selection, ByVal Element As XElement, ByVal Start As Integer, ByVal Length As Integer)
            Me.Selection = Selection
            Me.Element = Element
            Me.Start = Start
            _Length = Length
        End Sub

        Public Property Text As String
            Get
                Return Element.Value.Substring(Start, Length)
            End Get
            Set(ByVal value As String)
                Element.Value = Element.Value.Remove(Start, Length).Insert(Start, value)
                _Length = value.Length
            End Set
        End Property

        ''' <summary>
        ''' Length characters from the 1-based Start within this range.
        ''' </summary>
        Public Function Characters(ByVal Start As Integer, ByVal Length As Integer) As TextRange
            Return New TextRange(Selection, Element, Me.Start + Start - 1, Length)
        End Function

        Public Sub [Select]()
            Selection.Text = Me
        End Sub
    End Class

End Namespace
