// Jellify: the window shrinks into its centre, its rows wobbling sideways like jelly, while it
// fades. s0 = the window, c0.x = Value (1 shown, 0 gone).
ps_2_0
def c3, 0.5, 1, 0, 0.001
def c4, 0.159154943, 0.5, 6.28318531, -3.14159265
def c5, -1.5500992e-006, -2.1701389e-005, 0.0026041667, 0.00026041668
def c6, -0.020833334, -0.125, 1, 0.5
def c7, 9.42477796, 18.8495559, 0.3, 0
dcl t0.xy
dcl_2d s0
add r0.x, c3.y, -c0.x           // k = 1 - Value
mul r1.x, r0.x, c7.y
mad r1.x, t0.y, c7.x, r1.x      // angle = y * 3pi + k * 6pi
mad r1.x, r1.x, c4.x, c4.y
frc r1.x, r1.x
mad r1.x, r1.x, c4.z, c4.w
sincos r2.xy, r1.x, c5, c6
mul r0.y, r0.x, c7.z
mad r0.y, r2.y, r0.y, c3.y      // wobble = 1 + sin(angle) * k * 0.3
max r0.z, c0.x, c3.w
rcp r0.z, r0.z
mul r0.w, r0.z, r0.y
add r3.xy, t0, -c3.x
mul r3.x, r3.x, r0.w
mul r3.y, r3.y, r0.z
add r3.xy, r3, c3.x             // x' and y' scaled from the centre
texld r4, r3, s0
cmp r5.xy, r3, c3.y, c3.z
add r6.xy, c3.y, -r3
cmp r5.xy, r6, r5, c3.z
mul r5.x, r5.x, r5.y
mul r5.x, r5.x, c0.x
mul r4, r4, r5.x
mov oC0, r4
