// Aurora: the window withdraws upward behind a waving, glowing edge, like an aurora's curtain.
// s0 = the window, c0.x = Value (1 shown, 0 gone).
ps_2_0
def c3, 0.5, 1, 0, 8            // w = sharpness of the edge
def c4, 0.159154943, 0.5, 6.28318531, -3.14159265
def c5, -1.5500992e-006, -2.1701389e-005, 0.0026041667, 0.00026041668
def c6, -0.020833334, -0.125, 1, 0.5
def c7, 12.5663706, 0.15, 1.7, -0.35
def c8, 0.25, 1, 0.6, 0.8       // glow colour and strength
dcl t0.xy
dcl_2d s0
add r0.x, c3.y, -c0.x           // k = 1 - Value
mul r1.x, r0.x, c4.z
mad r1.x, t0.x, c7.x, r1.x      // angle = x * 4pi + k * 2pi
mad r1.x, r1.x, c4.x, c4.y
frc r1.x, r1.x
mad r1.x, r1.x, c4.z, c4.w
sincos r2.xy, r1.x, c5, c6
mad r1.y, r2.y, c7.y, t0.y      // t = y + 0.15 * sin(angle)
mad r1.z, c0.x, c7.z, c7.w      // edge h = Value * 1.7 - 0.35
add r1.w, r1.z, -r1.y
mul_sat r3.x, r1.w, c3.w        // shown above the edge
abs r3.y, r1.w
mad_sat r3.y, -r3.y, c3.w, c3.y
mul r3.y, r3.y, r0.x
mul r3.y, r3.y, c8.w            // glow along the edge, only while it moves
texld r4, t0, s0
mul r5, r4, r3.x
mul r3.y, r3.y, r4.w
mad r5.xyz, c8, r3.y, r5
mov oC0, r5
