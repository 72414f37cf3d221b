Namespace Global.Sydadex.Base

    Public Class Enumerati

        ''' <summary>
        ''' The values are implicit: Contanti is 0 and Manuale is 1, so inserting or reordering
        ''' members changes their numbers.
        ''' </summary>
        Public Enum PagamentiBase_Tipo As Short
            Contanti
            Manuale
        End Enum

        Public Enum FornSchemaPag_CheckItemResult
            OK
            DescInvalid
        End Enum

        Public Enum ClienteFattSchemaPag_CheckItemResult
            Valid
            DescrizioneRequired
        End Enum

    End Class

End Namespace
