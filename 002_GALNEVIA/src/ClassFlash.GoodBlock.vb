Partial Friend Class ClassFlash

    ''' <summary>
    ''' True when the [Good Blocks Area] check is on and block lies in GoodBlockStart(0) to
    ''' GoodBlockEnd(0), both ends included: such a block must not turn bad.
    ''' </summary>
    Private Function CheckBlockInGoodBlockRange(ByVal block As Long) As Boolean
        Return mAppIni.StopByGoodBlocks And (block >= mAppIni.GoodBlockStart(0) And block <= mAppIni.GoodBlockEnd(0))
    End Function

End Class
