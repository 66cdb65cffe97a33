''' <summary>The game is one form with module state: its tests run one at a time.</summary>
<CollectionDefinition("Game", DisableParallelization:=True)>
Public Class GameCollection
End Class
