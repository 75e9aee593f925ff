// Stand-in for the update interfaces and drawing-order structs of the native RDP core
// (TORBELIO.RDPNET.Core), which can't be had here: only the members and fields that
// 020's RdpClient uses. The stand-in RDP class (RDP.cs) calls them.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace TORBELIO.RDPNET {
    public enum VeldatecConnectstates {
        tsrdp_Disconnected,
        tsrdp_Connected,
        tsrdp_LogedinDesktop
    }

    public enum VeldatecConnectreasons {
        tsrdp_None,
        tsrdp_Connect_failed,
        tsrdp_Disconnected_user_Shutdown
    }
}

namespace TORBELIO.RDPNET.Core {
    public struct rdpContext { }
    public struct rdpBounds { }
    public struct PaletteUpdate { }
    public struct PlaySoundUpdate { }

    /// <summary>Surface bits as the core hands them on: a 32 bpp pixel block at a desktop position.</summary>
    public struct SurfaceBits {
        public int destLeft;
        public int destTop;
        public int width;
        public int height;
        public IntPtr bitmapData;
    }

    /// <summary>Reads SurfaceBits into a managed bitmap and its desktop rectangle.</summary>
    public unsafe class SurfaceBitsCommand {
        public Bitmap Bitmap { get; private set; }
        public Rectangle Rectangle { get; private set; }

        public void Read(SurfaceBits* surfaceBits) {
            Rectangle = new Rectangle(surfaceBits->destLeft, surfaceBits->destTop, surfaceBits->width, surfaceBits->height);
            Bitmap = new Bitmap(surfaceBits->width, surfaceBits->height, PixelFormat.Format32bppRgb);
            var data = Bitmap.LockBits(new Rectangle(0, 0, surfaceBits->width, surfaceBits->height), ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb);
            try {
                var row = new byte[surfaceBits->width * 4];
                for (int y = 0; y < surfaceBits->height; y++) {
                    Marshal.Copy(surfaceBits->bitmapData + y * row.Length, row, 0, row.Length);
                    Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, row.Length);
                }
            }
            finally {
                Bitmap.UnlockBits(data);
            }
        }
    }

    public struct OpaqueRectOrder {
        public int nLeftRect;
        public int nTopRect;
        public int nWidth;
        public int nHeight;
        public uint color;
    }

    public struct DstBltOrder { }
    public struct PatBltOrder { }
    public struct ScrBltOrder { }
    public struct DrawNineGridOrder { }
    public struct MultiDstBltOrder { }
    public struct MultiPatBltOrder { }
    public struct MultiScrBltOrder { }
    public struct MultiOpaqueRectOrder { }
    public struct MultiDrawNineGridOrder { }
    public struct LineToOrder { }
    public struct PolylineOrder { }
    public struct MemBltOrder { }
    public struct Mem3BltOrder { }
    public struct SaveBitmapOrder { }
    public struct GlyphIndexOrder { }
    public struct FastIndexOrder { }
    public struct FastGlyphOrder { }
    public struct PolygonSCOrder { }
    public struct PolygonCBOrder { }
    public struct EllipseSCOrder { }
    public struct EllipseCBOrder { }

    public unsafe interface IUpdate {
        void BeginPaint(rdpContext* context);
        void EndPaint(rdpContext* context);
        void ConnectStateUpdate(rdpContext* context, VeldatecConnectstates state, VeldatecConnectreasons reason);
        void SetBounds(rdpContext* context, rdpBounds* bounds);
        void Synchronize(rdpContext* context);
        void DesktopResize(rdpContext* context);
        void Palette(rdpContext* context, PaletteUpdate* palette);
        void PlaySound(rdpContext* context, PlaySoundUpdate* playSound);
        void SurfaceBits(rdpContext* context, SurfaceBits* surfaceBits);
    }

    public unsafe interface IPrimaryUpdate {
        void DstBlt(rdpContext* context, DstBltOrder* dstblt);
        void PatBlt(rdpContext* context, PatBltOrder* patblt);
        void ScrBlt(rdpContext* context, ScrBltOrder* scrblt);
        void OpaqueRect(rdpContext* context, OpaqueRectOrder* opaqueRect);
        void DrawNineGrid(rdpContext* context, DrawNineGridOrder* drawNineGrid);
        void MultiDstBlt(rdpContext* context, MultiDstBltOrder* multi_dstblt);
        void MultiPatBlt(rdpContext* context, MultiPatBltOrder* multi_patblt);
        void MultiScrBlt(rdpContext* context, MultiScrBltOrder* multi_scrblt);
        void MultiOpaqueRect(rdpContext* context, MultiOpaqueRectOrder* multi_opaque_rect);
        void MultiDrawNineGrid(rdpContext* context, MultiDrawNineGridOrder* multi_draw_nine_grid);
        void LineTo(rdpContext* context, LineToOrder* line_to);
        void Polyline(rdpContext* context, PolylineOrder* polyline);
        void MemBlt(rdpContext* context, MemBltOrder* memblt);
        void Mem3Blt(rdpContext* context, Mem3BltOrder* mem3blt);
        void SaveBitmap(rdpContext* context, SaveBitmapOrder* save_bitmap);
        void GlyphIndex(rdpContext* context, GlyphIndexOrder* glyph_index);
        void FastIndex(rdpContext* context, FastIndexOrder* fast_index);
        void FastGlyph(rdpContext* context, FastGlyphOrder* fast_glyph);
        void PolygonSC(rdpContext* context, PolygonSCOrder* polygon_sc);
        void PolygonCB(rdpContext* context, PolygonCBOrder* polygon_cb);
        void EllipseSC(rdpContext* context, EllipseSCOrder* ellipse_sc);
        void EllipseCB(rdpContext* context, EllipseCBOrder* ellipse_cb);
    }
}
