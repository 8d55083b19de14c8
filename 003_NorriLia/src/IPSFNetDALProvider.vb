''' <summary>
''' Factory contract that hands out IPSFNetDal objects, which are IDisposable and need disposing by
''' whoever holds them.
''' </summary>
Public Interface IPSFNetDALProvider
    Function CreateNewInstance() As IPSFNetDal
End Interface
