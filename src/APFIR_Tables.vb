''' <summary>
''' Declares shared Int16 lookup tables for lowpass/highpass filters at 48000 Hz, with one taps
''' array and one offset array per filter variant. Variants are grouped by knot count (2, 4, 6, 8)
''' and by family: BW and LR at every knot count, BS at 2 and 4 only, and eight NXF flex variants
''' from 75 down to 40 in steps of 5. Each combination has a Ripple002 and a Ripple010 version. Each
''' array is declared without bounds, so it holds Nothing until assigned, and indexing it before
''' then throws NullReferenceException. Because module members are shared, every caller in the
''' process reads and replaces the same arrays.
''' </summary>
Module APFIR_Tables
    '*****************************Lowpass/Highpass 2Knots FIRs for Fs=48000 Hz****************************
    'BW2
    Friend APFIR_TapsTableBW2Ripple002Fs48() As Int16
    ''' <summary>
    ''' Each Offset table pairs with the Taps table of the same suffix only by name. The
    ''' declarations fix neither length, so code that indexes one table with values taken from the
    ''' other must check both bounds itself.
    ''' </summary>
    Friend APFIR_OffsetTableBW2Ripple002Fs48() As Int16
    ''' <summary>
    ''' The Ripple010 pair mirrors the Ripple002 pair above, so adding a variant means declaring
    ''' both its taps array and its offset array.
    ''' </summary>
    Friend APFIR_TapsTableBW2Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableBW2Ripple010Fs48() As Int16
    'LR2
    Friend APFIR_TapsTableLR2Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableLR2Ripple002Fs48() As Int16
    ''' <summary>
    ''' Elements are Int16, so each stored value lies between -32768 and 32767, and a checked
    ''' conversion of a wider value into these arrays raises OverflowException.
    ''' </summary>
    Friend APFIR_TapsTableLR2Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableLR2Ripple010Fs48() As Int16
    'BS2
    Friend APFIR_TapsTableBS2Ripple002Fs48() As Int16
    ''' <summary>
    ''' Friend keeps these tables inside the assembly. COM clients reach them only through members
    ''' such as _FIR.InitApTables.
    ''' </summary>
    Friend APFIR_OffsetTableBS2Ripple002Fs48() As Int16
    ''' <summary>
    ''' BS stops at 4 knots: no 6-knot or 8-knot BS tables are declared, so nothing in this module
    ''' can serve BS at those knot counts.
    ''' </summary>
    Friend APFIR_TapsTableBS2Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableBS2Ripple010Fs48() As Int16
    '*****************************Lowpass/Highpass 4Knots FIRs for Fs=48000 Hz****************************
    'BW4
    Friend APFIR_TapsTableBW4Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableBW4Ripple002Fs48() As Int16
    Friend APFIR_TapsTableBW4Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableBW4Ripple010Fs48() As Int16
    'LR4
    Friend APFIR_TapsTableLR4Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableLR4Ripple002Fs48() As Int16
    Friend APFIR_TapsTableLR4Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableLR4Ripple010Fs48() As Int16
    'BS4
    Friend APFIR_TapsTableBS4Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableBS4Ripple002Fs48() As Int16
    Friend APFIR_TapsTableBS4Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableBS4Ripple010Fs48() As Int16
    '*****************************Lowpass/Highpass 6Knots FIRs for Fs=48000 Hz****************************
    'BW6
    Friend APFIR_TapsTableBW6Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableBW6Ripple002Fs48() As Int16
    Friend APFIR_TapsTableBW6Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableBW6Ripple010Fs48() As Int16
    'LR6
    Friend APFIR_TapsTableLR6Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableLR6Ripple002Fs48() As Int16
    Friend APFIR_TapsTableLR6Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableLR6Ripple010Fs48() As Int16
    '*****************************Lowpass/Highpass 8Knots FIRs for Fs=48000 Hz****************************
    'BW8
    Friend APFIR_TapsTableBW8Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableBW8Ripple002Fs48() As Int16
    Friend APFIR_TapsTableBW8Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableBW8Ripple010Fs48() As Int16
    'LR8
    Friend APFIR_TapsTableLR8Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableLR8Ripple002Fs48() As Int16
    Friend APFIR_TapsTableLR8Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableLR8Ripple010Fs48() As Int16
    '*****************************Lowpass/Highpass FLEX Filters for Fs=48000 Hz****************************
    'NXF75
    Friend APFIR_TapsTableNXF75Ripple002Fs48() As Int16
    ''' <summary>
    ''' Flex variants carry no knot count in their names and are told apart only by the number after
    ''' NXF and by the ripple suffix.
    ''' </summary>
    Friend APFIR_OffsetTableNXF75Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF75Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF75Ripple010Fs48() As Int16
    'NXF70
    Friend APFIR_TapsTableNXF70Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableNXF70Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF70Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF70Ripple010Fs48() As Int16
    'NXF65
    Friend APFIR_TapsTableNXF65Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableNXF65Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF65Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF65Ripple010Fs48() As Int16
    'NXF60
    Friend APFIR_TapsTableNXF60Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableNXF60Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF60Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF60Ripple010Fs48() As Int16
    'NXF55
    Friend APFIR_TapsTableNXF55Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableNXF55Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF55Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF55Ripple010Fs48() As Int16
    'NXF50
    Friend APFIR_TapsTableNXF50Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableNXF50Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF50Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF50Ripple010Fs48() As Int16
    'NXF45
    Friend APFIR_TapsTableNXF45Ripple002Fs48() As Int16
    Friend APFIR_OffsetTableNXF45Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF45Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF45Ripple010Fs48() As Int16
    'NXF40
    Friend APFIR_TapsTableNXF40Ripple002Fs48() As Int16
    ''' <summary>
    ''' NXF40 is the last flex entry, so a new flex variant needs its own taps and offset pair
    ''' declared alongside these.
    ''' </summary>
    Friend APFIR_OffsetTableNXF40Ripple002Fs48() As Int16
    Friend APFIR_TapsTableNXF40Ripple010Fs48() As Int16
    Friend APFIR_OffsetTableNXF40Ripple010Fs48() As Int16
End Module
