' Helpers that restyle a rectangular cell range of a SmartXLS WorkBook, given the start row and
' column and then the end row and column. Each one reads the range's current RangeStyle, changes
' only the attributes it handles and writes the style back over the same range. Calls can
' therefore be stacked, and a later call overrides only what it sets. Optional flags that are off
' leave the matching attribute as it was read rather than clearing it.
Imports SmartXLS

Module FunzioniExcel

#Region "Excel"
    ''' <summary>
    ''' Converts the three components with Color.FromArgb, which sets alpha to 255 and throws for
    ''' values outside 0 to 255. For example, 255, 0, 0 becomes the ARGB integer -65536, which is
    ''' passed to the other overload.
    ''' </summary>
    Sub colora(ByRef Pagina As WorkBook, rigaI As Integer, colonnaI As Integer, rigaF As Integer, colonnaF As Integer, r As Integer, g As Integer, b As Integer)
        colora(Pagina, rigaI, colonnaI, rigaF, colonnaF, System.Drawing.Color.FromArgb(r, g, b).ToArgb)
    End Sub
    ''' <summary>
    ''' Pattern is forced to 1 on every call, replacing whatever pattern the range had, and
    ''' PatternFG takes the colour.
    ''' </summary>
    Sub colora(ByRef Pagina As WorkBook, rigaI As Integer, colonnaI As Integer, rigaF As Integer, colonnaF As Integer, colore As Integer)
        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            .Pattern = 1
            .PatternFG = colore
            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub
    ''' <summary>
    ''' FontBold is always turned on. With centrato False, the horizontal alignment stays as read
    ''' instead of being reset.
    ''' </summary>
    Sub Grassetto(ByRef Pagina As WorkBook, rigaI As Integer, colonnaI As Integer, rigaF As Integer, colonnaF As Integer, centrato As Boolean)
        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            If centrato Then .HorizontalAlignment = 2
            .FontBold = True
            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub
    ''' <summary>
    ''' Widths go through CShort, which rounds a tie to the nearest even integer, so 1.5 becomes 2,
    ''' 2.5 also becomes 2 and 0.4 becomes 0. Disabled groups keep their existing borders.
    ''' </summary>
    Sub bordiEsterniInterni(ByRef Pagina As WorkBook, rigaI As Integer, colonnaI As Integer, rigaF As Integer, colonnaF As Integer, Optional esterne As Boolean = True, Optional verticali As Boolean = True, Optional orizzontali As Boolean = True, Optional larghezzaRigheEsterne As Single = 1, Optional larghezzaRigheInterne As Single = 1)
        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            If esterne = True Then
                .LeftBorder = CShort(larghezzaRigheEsterne)
                .RightBorder = CShort(larghezzaRigheEsterne)
                .BottomBorder = CShort(larghezzaRigheEsterne)
                .TopBorder = CShort(larghezzaRigheEsterne)
            End If
            If verticali = True Then
                .VerticalInsideBorder = CShort(larghezzaRigheInterne)
            End If
            If orizzontali = True Then
                .HorizontalInsideBorder = CShort(larghezzaRigheInterne)
            End If

            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub
    Sub SetFont(ByRef Pagina As WorkBook,
                rigaI As Integer,
                colonnaI As Integer,
                rigaF As Integer,
                colonnaF As Integer,
                size As Integer,
                Optional FontName As String = "",
                Optional parBold As Boolean = False,
                Optional Orientation As Short = 0,
                Optional fontColor As Integer? = Nothing)

        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            ' The size is stored multiplied by 20, so 11 becomes 220.
            .FontSize = size * 20
            ' Orientation and WordWrap are written on every call, so the default 0 replaces any
            ' orientation the range had. An empty font name, parBold False or no fontColor leave
            ' those attributes unchanged.
            .Orientation = Orientation
            .WordWrap = True
            If Not String.IsNullOrWhiteSpace(FontName) Then .FontName = FontName
            If parBold Then .FontBold = True
            If fontColor Is Nothing Then
            Else
                .FontColor = fontColor.Value
            End If
            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub

    ''' <summary>
    ''' Touches only Orientation, for ranges whose other attributes must stay as they are.
    ''' </summary>
    Sub SetOrientation(ByRef Pagina As WorkBook,
                rigaI As Integer,
                colonnaI As Integer,
                rigaF As Integer,
                colonnaF As Integer,
                Orientation As Short)

        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            .Orientation = Orientation
            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub
    Sub formattazioneCentrale(ByRef Pagina As WorkBook, rigaI As Integer, colonnaI As Integer, rigaF As Integer, colonnaF As Integer)
        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            .HorizontalAlignment = 2
            .VerticalAlignment = 1
            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub
    ''' <summary>
    ''' MergeCells is set to True. With TestoAlCentro, which is the default, it also applies the
    ''' same alignment values 2 and 1 as formattazioneCentrale.
    ''' </summary>
    Sub unisciCelle(ByRef Pagina As WorkBook, rigaI As Integer, colonnaI As Integer, rigaF As Integer, colonnaF As Integer, Optional TestoAlCentro As Boolean = True)
        Dim stile As RangeStyle = Pagina.getRangeStyle(rigaI, colonnaI, rigaF, colonnaF)
        With stile
            .MergeCells = True
            If TestoAlCentro = True Then
                .HorizontalAlignment = 2
                .VerticalAlignment = 1
            End If
            Pagina.setRangeStyle(stile, rigaI, colonnaI, rigaF, colonnaF)
        End With
    End Sub
#End Region

End Module
