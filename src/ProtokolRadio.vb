' Jenis protokol CAT radio: Icom CI-V (biner), Yaesu CAT dan Kenwood (teks).
Public Enum ProtokolRadio As Integer
    ''' <summary>
    ''' Values are explicit, so reordering the members does not change their numbers.
    ''' </summary>
    IcomCiv = 0
    YaesuCat = 1
    Kenwood = 2
End Enum
