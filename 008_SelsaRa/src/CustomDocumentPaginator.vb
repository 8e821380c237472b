Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents

''' <summary>
''' Wraps another paginator and draws a page-number header on every page after the first and a
''' footer on every page. Size, count and source come from the inner paginator, so both always
''' report the same values.
''' </summary>
Public Class CustomDocumentPaginator
    Inherits DocumentPaginator

    Private ReadOnly _inner As DocumentPaginator
    Private ReadOnly _footerHeight As Double = 80
    Private ReadOnly _headerHeight As Double = 60

    Public Sub New(inner As DocumentPaginator)
        _inner = inner

        ' Adjust the page size to leave space for the header and the footer.
        Dim adjustedHeight As Double = _inner.PageSize.Height - _headerHeight - _footerHeight
        ' This changes the inner paginator itself. For example, a 1056-high page leaves 916 for
        ' content. The reservation happens only here.
        _inner.PageSize = New Size(inner.PageSize.Width, adjustedHeight)
    End Sub

    Public Overrides Function GetPage(pageNumber As Integer) As DocumentPage
        ' Header and footer text read PageCount, so the count must be known before either is
        ' built.
        If Not _inner.IsPageCountValid Then _inner.ComputePageCount()

        Dim basePage As DocumentPage = _inner.GetPage(pageNumber)

        ' Create a container visual to hold header, original page visual, and footer.
        Dim container = New ContainerVisual()
        Dim content = New ContainerVisual()

        ' Add header and footer to the container.
        If pageNumber > 0 Then ' Only add header to pages after the first page
            ' pageNumber is zero-based and labels add one, so index 0 would print "Page 1 of n".
            Dim header As Visual = CreateHeader(pageNumber + 1)
            container.Children.Add(header)
            ' The page visual moves below the header band.
            content.Transform = New TranslateTransform(0, _headerHeight)
        End If
        ' Children render in the order they are added, so where they overlap the footer draws on
        ' top of the page visual.
        content.Children.Add(basePage.Visual)
        container.Children.Add(content)
        Dim footer As Visual = CreateFooter(pageNumber + 1)
        container.Children.Add(footer)

        ' Create a new DocumentPage of the whole page with the container as the visual
        ' and the original page's BleedBox and ContentBox.
        Return New DocumentPage(container, New Size(PageSize.Width, PageSize.Height + _headerHeight + _footerHeight), basePage.BleedBox, basePage.ContentBox)
    End Function

    Private Function CreateFooter(pageNumber As Integer) As Visual
        ' Create page number text.
        Dim pageNumberText = New TextBlock With {
        .Text = $"Page {pageNumber} of {PageCount}",
        .FontSize = 12,
        .FontWeight = FontWeights.Medium,
        .HorizontalAlignment = HorizontalAlignment.Right,
        .Margin = New Thickness(0, 1, 0, 0)
    }

        ' Create document icon image.
        Dim documentIcon = New Controls.Image With {
        .Source = SvgResource.Icon_DocumentFooter,
        .Height = 30,
        .HorizontalAlignment = HorizontalAlignment.Left
    }

        ' Create a grid for the footer to manage layout
        Dim footerGrid = New Grid With {
        .VerticalAlignment = VerticalAlignment.Top,
        .Margin = New Thickness(0, 10, 0, 0)  ' Adjust the top margin to reduce the gap above
    }
        ' Two equal star columns split the footer width in half, with the icon on the left and the
        ' number on the right.
        footerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)}) ' For icon
        footerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)}) ' For page number

        ' Add icon and page number to the footer grid
        Grid.SetColumn(documentIcon, 0)
        footerGrid.Children.Add(documentIcon)

        Grid.SetColumn(pageNumberText, 1)
        footerGrid.Children.Add(pageNumberText)

        ' Create the footer border with the top border and the footer grid
        Dim footerBorder = New Border With {
        .Width = PageSize.Width - 80,
        .Height = _footerHeight,
        .Child = footerGrid,
        .BorderThickness = New Thickness(0, 1, 0, 0),  ' Border on the top only
        .BorderBrush = Brushes.Gray
    }

        ' Measure and Arrange the footer
        footerBorder.Measure(New Size(PageSize.Width, _footerHeight))
        ' PageSize here is the inner size already reduced in the constructor, so the footer takes the
        ' band reserved below the header and the content. With 916, it spans 976 to 1056.
        footerBorder.Arrange(New Rect(0, _headerHeight + PageSize.Height, PageSize.Width, _footerHeight))

        Return footerBorder
    End Function


    Private Function CreateHeader(pageNumber As Integer) As Visual
        ' Create page number text.
        Dim pageNumberText = New TextBlock With {
        .Text = $"Page {pageNumber} of {PageCount}",
        .FontSize = 12,
        .FontWeight = FontWeights.Medium,
        .HorizontalAlignment = HorizontalAlignment.Right,
        .VerticalAlignment = VerticalAlignment.Center
    }

        ' Create the header border
        Dim headerBorder = New Border With {
        .Width = PageSize.Width - 80,
        .Height = _headerHeight,
        .BorderBrush = Brushes.LightGray,
        .BorderThickness = New Thickness(0, 0, 0, 0), ' Optional border
        .Child = pageNumberText
    }

        ' Measure and Arrange the header
        headerBorder.Measure(New Size(PageSize.Width, _headerHeight))
        headerBorder.Arrange(New Rect(0, 0, PageSize.Width, _headerHeight)) ' 0 offset from the top

        Return headerBorder
    End Function

    Public Overrides ReadOnly Property IsPageCountValid As Boolean
        Get
            Return _inner.IsPageCountValid
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount As Integer
        Get
            Return _inner.PageCount
        End Get
    End Property

    Public Overrides Property PageSize As Size
        Get
            Return _inner.PageSize
        End Get
        Set(value As Size)
            ' Values set here reach the inner paginator unchanged; no header or footer space is
            ' subtracted.
            _inner.PageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source As IDocumentPaginatorSource
        Get
            Return _inner.Source
        End Get
    End Property
End Class
