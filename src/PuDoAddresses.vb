' Adds no members of its own; all behaviour comes from PuDoAddressesBase.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Data.SqlClient
Public Class PuDoAddresses
    Inherits PuDoAddressesBase

End Class
