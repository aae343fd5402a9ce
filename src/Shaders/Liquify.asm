// Liquify: the window melts into waves that grow while it fades.
// s0 = the window, c0.x = Value (1 shown, 0 gone).
ps_2_0
def c3, 0.5, 1, 0, 0.06         // amplitude of the waves in w
def c4, 0.159154943, 0.5, 6.28318531, -3.14159265
def c5, -1.5500992e-006, -2.1701389e-005, 0.0026041667, 0.00026041668
def c6, -0.020833334, -0.125, 1, 0.5
def c7, 15.7079633, 12.5663706, 0, 0
dcl t0.xy
dcl_2d s0
add r0.x, c3.y, -c0.x           // k = 1 - Value
mul r0.y, r0.x, c4.z            // phase = k * 2pi
mad r1.x, t0.y, c7.x, r0.y      // rows wave
mad r1.y, t0.x, c7.y, r0.y      // columns wave
mad r1.xy, r1, c4.x, c4.y       // wrap both angles into -pi..pi
frc r1.xy, r1
mad r1.xy, r1, c4.z, c4.w
sincos r2.xy, r1.x, c5, c6
sincos r3.xy, r1.y, c5, c6
mul r0.z, r0.x, c3.w            // k * amplitude
mad r4.x, r2.y, r0.z, t0.x
mad r4.y, r3.y, r0.z, t0.y
texld r5, r4, s0
cmp r6.xy, r4, c3.y, c3.z       // 0 <= x', y' <= 1
add r7.xy, c3.y, -r4
cmp r6.xy, r7, r6, c3.z
mul r6.x, r6.x, r6.y
mul r6.x, r6.x, c0.x
mul r5, r5, r6.x
mov oC0, r5
