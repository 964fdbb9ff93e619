// Pass 0: the water shows refraMap (the temple drawn offscreen) at its projected position, moved by
// noiseMap scrolled with time; valori.x is the clarity. Pass 1: the temple with base and bump.
float4x4 trasformed;
float4x4 worldview;
float4 lightDir;
float time;
float4 valori;
texture refraMap;
texture noiseMap;
texture base;
texture bump;
sampler refraS = sampler_state { Texture = <refraMap>; AddressU = Clamp; AddressV = Clamp; };
sampler noiseS = sampler_state { Texture = <noiseMap>; };
sampler baseS = sampler_state { Texture = <base>; };
sampler bumpS = sampler_state { Texture = <bump>; };

void vsAcqua(float4 pos : POSITION, float3 normal : NORMAL, float2 uv : TEXCOORD0,
             out float4 oPos : POSITION, out float2 oUv : TEXCOORD0, out float4 proiettata : TEXCOORD1)
{
    oPos = proiettata = mul(pos, trasformed);
    oUv = uv;
}

float4 psAcqua(float2 uv : TEXCOORD0, float4 proiettata : TEXCOORD1) : COLOR
{
    float2 rumore = tex2D(noiseS, uv * 8 + time).xy * 2 - 1;
    float2 schermo = proiettata.xy / proiettata.w * float2(0.5, -0.5) + 0.5;
    float4 rifratta = tex2D(refraS, schermo + rumore * 0.02);
    return lerp(float4(0, 0.2, 0.3, 1), rifratta, saturate(0.5 + valori.x / 100));
}

void vsTempio(float4 pos : POSITION, float3 normal : NORMAL, float2 uv : TEXCOORD0,
              float3 tangent : TANGENT2, float3 binormal : BINORMAL3,
              out float4 oPos : POSITION, out float2 oUv : TEXCOORD0, out float3 luce : TEXCOORD1)
{
    oPos = mul(mul(pos, worldview), trasformed);
    oUv = uv;
    luce = mul(float3x3(tangent, binormal, normal), lightDir.xyz);
}

float4 psTempio(float2 uv : TEXCOORD0, float3 luce : TEXCOORD1) : COLOR
{
    float3 n = tex2D(bumpS, uv).xyz * 2 - 1;
    return tex2D(baseS, uv) * (0.5 + 0.5 * saturate(dot(n, luce)));
}

technique waterR
{
    pass P0 { VertexShader = compile vs_2_0 vsAcqua(); PixelShader = compile ps_2_0 psAcqua(); }
    pass P1 { VertexShader = compile vs_2_0 vsTempio(); PixelShader = compile ps_2_0 psTempio(); }
}
