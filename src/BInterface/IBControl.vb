' Contract for controls that lay themselves out, exposing label and text widths, left position and
' spacing, plus an alignment call taking a container and index.
Namespace BInterface
    Public Interface IBControl
        Property IndexAlign As Byte
        Property AutoAlignMB As Boolean
        Property AutoAllinea As Boolean
        Property Spaziatura As Double
        ReadOnly Property LblWidth As Double
        Property TextWidth As Double
        Property Left As Double
        Sub AllineaControlli(Contenitore As Object, Index As Byte)
    End Interface
End Namespace
