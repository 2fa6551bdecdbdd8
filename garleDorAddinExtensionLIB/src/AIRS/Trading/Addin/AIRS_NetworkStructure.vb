Namespace AIRS.Trading.Addin

    ''' <summary>The shape of a brain: its layers and their sizes.</summary>
    <Serializable()> Public Class AIRS_NetworkStructure

        ''' <summary>
        ''' Basic is the only member, so every structure has this network type.
        ''' </summary>
        Public Enum EnumNetworkType
            Basic
        End Enum

        Public Property NetworkType As EnumNetworkType = EnumNetworkType.Basic
        ''' <summary>
        ''' By default the network has six inputs, one hidden layer of six neurons and one output.
        ''' </summary>
        Public Property InputLayerSize As Integer = 6
        Public Property HiddenLayerSize As Integer = 6
        Public Property OutputLayerSize As Integer = 1
        Public Property HiddenLayers As Integer = 1

    End Class

End Namespace
