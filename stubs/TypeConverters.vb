' Stand-in for the maker's library TORTERIO.TypeConverters.
Namespace TORTERIO.TypeConverters

    ''' <summary>Converts the Boolean properties shown in a property grid.</summary>
    Public Class BooleanConverter
        Inherits System.ComponentModel.BooleanConverter
    End Class

End Namespace
