''' <summary>
''' Serializable enum whose members Zero to Five carry integer values 0 to 5.
''' </summary>
<Serializable()> _
Public Enum LeftBracketOp
    Zero = 0
    One = 1
    Two = 2
    Three = 3
    Four = 4
    Five = 5
End Enum
