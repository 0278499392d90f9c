(Sample for the example: two tools, cuts at two depths, one arc)
G21 G90
T1 M6
G0 Z5
G0 X0 Y0
G1 Z-1 F300
G1 X40
G1 Y30
G1 X0
G1 Y0
G1 Z-2
G1 X40
G0 Z5
T2 M6
G0 X10 Y15
G1 Z-1
G2 X30 Y15 I10 J0
G0 Z5
M30
