Namespace BAttributes
    Public Module ModBAttributes
#Region "Enum"
        ''' <summary>
        ''' Backed by Byte, so values must stay between 0 and 255.
        ''' </summary>
        Public Enum eBAttributes As Byte ' identifica gli attributi custom gestiti dal Framework
            Description = 0
            Category = 1
            BCaptionAttribute = 2
            BOrderPosition = 3
            BFieldSettingAttribute = 4
        End Enum
#End Region
    End Module
End Namespace
