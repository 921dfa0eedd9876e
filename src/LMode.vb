''' <summary>
''' None is -1, so the other members are numbered from 0 in order, c = 0 through ut = 9.
''' </summary>
Friend Enum LMode
    None = -1
    c
    d
    u
    exp
    t
    sinWt
    sinTheda
    cosWt
    cosTheda
    ut
End Enum
'▲　Laplace Transform Code
