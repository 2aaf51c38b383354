''' <summary>
''' Holds named integer constants and no logic; the T_BEST_ values are scattered, while the T_FERA_
''' values run without gaps from 577 to 584, ordered ELE before NOD and, within each, LONG then TRAN
''' for UP and then for DOWN.
''' </summary>
Module TheoreticalReinforcement
    Public Const T_BEST_AS1 As Integer = 919
    Public Const T_BEST_AS2 As Integer = 920
    Public Const T_BEST_STIRRUPS_DENS As Integer = 1947
    Public Const T_BEST_CALC_POINTS As Integer = 1160
    Public Const T_BEST_XPOS As Integer = 1918

    Public Const T_FERA_ELE_LONG_UP As Integer = 577
    Public Const T_FERA_ELE_TRAN_UP As Integer = 578
    Public Const T_FERA_ELE_LONG_DOWN As Integer = 579
    Public Const T_FERA_ELE_TRAN_DOWN As Integer = 580
    Public Const T_FERA_NOD_LONG_UP As Integer = 581
    Public Const T_FERA_NOD_TRAN_UP As Integer = 582
    Public Const T_FERA_NOD_LONG_DOWN As Integer = 583
    Public Const T_FERA_NOD_TRAN_DOWN As Integer = 584
End Module
