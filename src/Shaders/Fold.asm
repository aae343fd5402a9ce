// Fold: the window folds flat toward its horizontal middle line and darkens while it fades.
// s0 = the window, c0.x = Value (1 shown, 0 gone).
ps_2_0
def c3, 0.5, 1, 0, 0.001
dcl t0.xy
dcl_2d s0
max r0.x, c0.x, c3.w
rcp r0.x, r0.x
add r1.y, t0.y, -c3.x
mad r1.y, r1.y, r0.x, c3.x      // y' = 0.5 + (y - 0.5) / Value
mov r1.x, t0.x
texld r2, r1, s0
cmp r3.x, r1.y, c3.y, c3.z      // y' >= 0
add r3.y, c3.y, -r1.y
cmp r3.x, r3.y, r3.x, c3.z      // and y' <= 1
mad r4.x, c0.x, c3.x, c3.x      // shade 0.5 .. 1
mul r2.xyz, r2, r4.x
mul r3.x, r3.x, c0.x
mul r2, r2, r3.x
mov oC0, r2
