''' <summary>
''' Settings shared by the classes of the library.
''' </summary>
Friend Module AnagCommon

  ''' <summary>Command timeout, in seconds, of the connections that the classes open.</summary>
  Friend Const _DefCommandTimeout As Integer = 400

End Module
