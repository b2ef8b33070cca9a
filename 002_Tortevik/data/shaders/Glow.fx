// Glow: a pixel effect for the Direct3D renderer. The GDI+ stand-in draws without shaders.
float opacity;
float pixelSize;
float3 colorValue;
technique Glow { }
