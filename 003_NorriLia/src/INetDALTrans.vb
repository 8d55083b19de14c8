''' <summary>
''' A DAL whose statements run in one transaction of their own until Commit or Abort (see
''' NetDALTrans); disposing it without Commit aborts.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Interface INetDALTrans
    Inherits IDisposable
    ReadOnly Property DAL As IPSFNetDal
End Interface
