' Stand-in for PrintTicket.Enums of the maker's ticket-printing library.

Namespace Enums

    ''' <summary>
    ''' Where a barcode's text is printed; the value is the ESC/POS GS H code.
    ''' </summary>
    Public Enum Positions As Byte
        NotPrint = 0
    End Enum

End Namespace
