// Twirl: the window whirls around its centre, most at the centre, while it fades.
// s0 = the window, c0.x = Value (1 shown, 0 gone), c1.x = width, c2.x = height in pixels.
ps_2_0
def c3, 0.5, 1, 0, 6            // w = the largest turn, in radians
def c4, 0.159154943, 0.5, 6.28318531, -3.14159265
def c5, -1.5500992e-006, -2.1701389e-005, 0.0026041667, 0.00026041668
def c6, -0.020833334, -0.125, 1, 0.5
dcl t0.xy
dcl_2d s0
mov r0.x, c1.x
mov r0.y, c2.x
add r1.xy, t0, -c3.x
mul r1.xy, r1, r0               // p = offset from the centre in pixels
dp2add r2.x, r1, r1, c3.z
rsq r2.x, r2.x
rcp r2.x, r2.x                  // |p|
max r2.y, r0.x, r0.y
mul r2.y, r2.y, c3.x
rcp r2.y, r2.y
mul_sat r2.x, r2.x, r2.y        // distance 0 at the centre .. 1 at the far edge
add r2.x, c3.y, -r2.x
add r3.x, c3.y, -c0.x
mul r3.x, r3.x, c3.w
mul r3.x, r3.x, r2.x            // angle = (1 - Value) * 6 * (1 - distance)
mad r3.x, r3.x, c4.x, c4.y
frc r3.x, r3.x
mad r3.x, r3.x, c4.z, c4.w
sincos r4.xy, r3.x, c5, c6
mul r5.x, r1.x, r4.x
mad r5.x, -r1.y, r4.y, r5.x
mul r5.y, r1.x, r4.y
mad r5.y, r1.y, r4.x, r5.y      // p turned by the angle
rcp r6.x, r0.x
rcp r6.y, r0.y
mad r5.xy, r5, r6, c3.x
texld r7, r5, s0
cmp r8.xy, r5, c3.y, c3.z
add r9.xy, c3.y, -r5
cmp r8.xy, r9, r8, c3.z
mul r8.x, r8.x, r8.y
mul r8.x, r8.x, c0.x
mul r7, r7, r8.x
mov oC0, r7
