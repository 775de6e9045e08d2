''' <summary>
''' Serializable record of the creating and last-changing user ID and timestamp.
''' </summary>
<Serializable()>
Public Structure ControleDeRegistro
    Dim CriacaoIDUsuario As Integer
    Dim CriacaoData As DateTime
    Dim AlteracaoIDUsuario As Integer
    Dim AlteracaoData As DateTime
End Structure
