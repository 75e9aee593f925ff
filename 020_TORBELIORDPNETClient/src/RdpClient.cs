/*
 * Wraps an RDP session object and turns its drawing callbacks into .NET events or into an
 * off-screen bitmap, and sends mouse and keyboard input back to it. Connect picks a pixel format
 * from the colour depth, registers this object as the update receiver and starts a thread that
 * polls the session every 10 ms. In event mode, bitmaps that arrive between BeginPaint and
 * EndPaint are queued by id and raised as NewRdpElement events at EndPaint. In queue mode, drawing
 * goes into a buffer bitmap with a list of dirty rectangles that GetBufferdBitmaps drains. A
 * ReaderWriterLock guards the queue and the buffer, which the callback side and the caller share.
 * DesktopResize applies a new size by disconnecting, building a fresh session and connecting
 * again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using TORBELIO.RDPNET.Client;
using TORBELIO.RDPNET.Core.Settings;
using TORBELIO.RDPNET.Core;

namespace TORBELIO.RDPNET.Client {
    /// <summary>
    /// Marked unsafe because the IUpdate and IPrimaryUpdate callbacks receive raw pointers to
    /// context and order structures.
    /// </summary>
    public unsafe class RdpClient : IPrimaryUpdate, IUpdate {
        // Define event handlers in the class
        public delegate void BeginPaintHandler(object sender, EventArgs e);
        public event BeginPaintHandler BeginPaint;

        public delegate void EndPaintHandler(object sender, EventArgs e);
        public event EndPaintHandler EndPaint;

        public delegate void NewRdpElementHandler(object sender, RDPEventArgs e);
        /// <summary>
        /// Raised once per queued bitmap at EndPaint in event mode, and once per OpaqueRect order
        /// in both modes.
        /// </summary>
        public event NewRdpElementHandler NewRdpElement;

        public delegate void ConnectStateHandler(object sender, ConnectStateEventArgs e);
        /// <summary>
        /// Not raised while a DesktopResize is tearing down the old session.
        /// </summary>
        public event ConnectStateHandler ConnectState;

        private RDP rdp;
        private CoreSettings settings;

        private Thread _thread;
        /// <summary>
        /// Keyed by the id from newid, so iterating Values yields bitmaps in the order they
        /// arrived.
        /// </summary>
        private SortedList<long, BitmapOrderData> _bitmaplist;

        /// <summary>
        /// Colour converter handle, created on the first OpaqueRect and reused after that.
        /// </summary>
        private IntPtr _clrconv;
        private bool _procRunning = true;
        /// <summary>
        /// Set only after a successful Connect; DesktopResize and LogOff do nothing while it is
        /// false.
        /// </summary>
        private bool _isLogin = false;

        readonly ReaderWriterLock _rwl = new ReaderWriterLock();
        /// <summary>
        /// Counter behind newid; it is changed through Interlocked so ids stay distinct when
        /// several threads draw ids.
        /// </summary>
        private long _globalorderid = 0;

        /// <summary>
        /// Net number of bitmaps queued in the current paint cycle; EndPaint only flushes when it
        /// is above zero.
        /// </summary>
        private int _updatecount = 0;

        List<Rectangle> _queuelist;
        /// <summary>
        /// While true, ConnectStateUpdate swallows state changes instead of raising ConnectState.
        /// </summary>
        private bool noconnectstateupdate = false;

        public bool QueueMode { get; set; }
        Bitmap _bufferbitmap;
        /// <summary>
        /// Returns a copy, so the caller owns the returned bitmap and must dispose it; it is null
        /// outside queue mode or before Connect.
        /// </summary>
        public Bitmap Bufferbitmap {
            get { 
                if (_bufferbitmap != null)
                    return (Bitmap)_bufferbitmap.Clone();
                return null;
            }
        }

        public RdpClient()
        {
            QueueMode = false;
            _bufferbitmap = null;
            _bitmaplist = new SortedList<long, BitmapOrderData>();
            intirdp();
            settings = new CoreSettings();
        }

        void intirdp() {
            rdp = new RDP();
            // The session is passed in as a parameter, so the thread keeps polling the instance it
            // was created with even after the rdp field is replaced.
            _thread = new Thread(() => ThreadProc(rdp));
        }

        ~RdpClient() {
            if (_bitmaplist != null) {
                _bitmaplist.Clear();
                _bitmaplist = null;
            }
        }

        private long newid()
        {
            // At the maximum the counter is reset to zero, so the next id handed out is 1.
            if (_globalorderid == Int64.MaxValue)
                Interlocked.Exchange(ref _globalorderid, 0);
            return Interlocked.Increment(ref _globalorderid);
        }

        public bool Connect() {
            // For example, a depth of 15 selects RGB555; any unlisted depth, such as 12, falls
            // back to RGB565 while DesktopDeep keeps its value.
            switch (settings.DesktopDeep) {
                case 8:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format8bppIndexed;
                    break;
                case 15:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format16bppRgb555;
                    break;
                case 16:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format16bppRgb565;
                    break;
                case 24:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format24bppRgb;
                    break;
                case 32:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format32bppRgb;
                    break;
                case 48:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format48bppRgb;
                    break;
                default:
                    settings.DesktopDeepPixelFormat = PixelFormat.Format16bppRgb565;
                    break;
            }

            // In queue mode, updates are collected into one off-screen bitmap plus a list of dirty
            // rectangles and are read back with GetBufferdBitmaps, instead of being raised as
            // paint events. The buffer holds the colours as converted to 32 bpp (Mono's GDI+
            // can't draw into 16 bpp or indexed bitmaps).
            if (QueueMode) {
                _bufferbitmap = new Bitmap(settings.DesktopWidth, settings.DesktopHeight, PixelFormat.Format32bppRgb);
                _queuelist = new List<Rectangle>();
            }

            // Both update interfaces are registered before rdp.Connect runs, so they are in place
            // for any callbacks during the connection.
            rdp.SetUpdateInterface(this);
            rdp.SetPrimaryUpdateInterface(this);
            if (rdp.Connect(settings)) {
                _isLogin = true;
                _procRunning = true;
                // A Thread can be started only once, which is why Disconnect replaces _thread with
                // a fresh, unstarted one.
                _thread.Start();
                return true;
            }

            _isLogin = false;
            _procRunning = false;
            return false;
        }

        public CoreSettings Settings {
            get { return settings; }
        }

        public RDPEventArgs[] GetBufferdBitmaps() {
            List<RDPEventArgs> returnitems = new List<RDPEventArgs>();
            // A writer lock is needed because the dirty list is cleared here, not just read.
            _rwl.AcquireWriterLock(-1);

            try {
                if (_bufferbitmap != null) {
                    foreach (var rectangle in _queuelist) {
                        // Skips rectangles that ended up empty, for example a fill lying wholly
                        // outside the buffer that Rectangle.Intersect reduced to Rectangle.Empty.
                        if (rectangle.Width <= 0 || rectangle.Height <= 0)
                            continue;

                        // The region copy is disposed at the end of the block; only its second
                        // clone goes into the result, and the caller owns it.
                        using (var images = _bufferbitmap.Clone(rectangle, _bufferbitmap.PixelFormat)) {
                            returnitems.Add(new RDPEventArgs(newid(), RDPEventArgs.RDPEventTypes.DrawBitmap, (Bitmap)images.Clone(), rectangle));
                        }
                    }
                    _queuelist.Clear();
                }
            }
            finally {
                _rwl.ReleaseWriterLock();
            }

            return returnitems.ToArray();
        }

        public void Disconnect() {
            if(_procRunning)
            {
                // Clearing _procRunning afterwards ends the polling loop on its next pass.
                var disconnectresult = rdp.Disconnect();
                _procRunning = false;
                _thread = new Thread(() => ThreadProc(rdp));
            }
        }

        public bool LogOff() {
            if (_isLogin) {
                _isLogin = false;
                // The flag is cleared before the call, so a second LogOff returns false without
                // reaching the session.
                return rdp.LogOff();
            }
            return false;
        }

        public void DesktopResize(int width, int height, int colordeep) {
            if (!_isLogin)
                return;

            // Non-positive arguments keep the current setting: DesktopResize(0, 768, 0) on a
            // 1024x768, 16-bit session keeps width 1024 and depth 16.
            if (width <= 0)
                width = settings.DesktopWidth;
            if (height <= 0)
                height = settings.DesktopHeight;

            if (colordeep <= 0)
                colordeep = settings.DesktopDeep;

            if (_isLogin) {
                // Mutes the state events that the disconnect raises; it is reset before Connect so
                // the new session's states are reported.
                noconnectstateupdate = true;
                Disconnect();
                if (_bufferbitmap != null) {
                    // The old buffer has the old size; in queue mode Connect allocates a new one
                    // from the updated settings.
                    _bufferbitmap.Dispose();
                    _bufferbitmap = null;
                }
                rdp = null;
                intirdp();
                settings.DesktopDeep = colordeep;
                settings.DesktopWidth = width;
                settings.DesktopHeight = height;
                noconnectstateupdate = false;
                Connect();
            } else {
                settings.DesktopDeep = colordeep;
                settings.DesktopWidth = width;
                settings.DesktopHeight = height;
            }
        }

        [Flags]
        internal enum PointerFlags {
            /// <summary>
            /// The values are combined and sent as a single 16-bit word; WheelRotationMask covers
            /// the low nine bits that carry the wheel amount.
            /// </summary>
            PtrFlagsNone = 0x0000,
            PtrFlagsWheel = 0x0200,
            PtrFlagsWheelNegative = 0x0100,
            PtrFlagsMove = 0x0800,
            PtrFlagsDown = 0x8000,
            PtrFlagsButton1 = 0x1000,
            PtrFlagsButton2 = 0x2000,
            PtrFlagsButton3 = 0x4000,
            WheelRotationMask = 0x01FF,
            WheelRotationData1 = 0x0078,
            WheelRotationData2 = 0x0088
        }

        // KeyboardFlags
        [Flags]
        public enum KeyboardEventTypes {
            /// <summary>
            /// Passed through unchanged as a ushort, so flags combine bitwise: KBD_FLAGS_EXTENDED |
            /// KBD_FLAGS_RELEASE gives 0x8100.
            /// </summary>
            KBD_NONE = 0x0000,
            KBD_FLAGS_EXTENDED = 0x0100,
            KBD_FLAGS_DOWN = 0x4000,
            KBD_FLAGS_RELEASE = 0x8000,
            // The names 002's ServiceItem uses for the same flags.
            none = KBD_NONE,
            tsrdp_extendedkey_flag = KBD_FLAGS_EXTENDED,
            tsrdp_keydown_flag = KBD_FLAGS_DOWN,
            tsrdp_keyup_flag = KBD_FLAGS_RELEASE
        }

        public enum MouseEventTypes {
            MouseMove,
            MouseDown,
            MouseUp,
            MouseWheel
        }

        /// <summary>
        /// A press sends PtrFlagsDown with the button flag, a release sends the button flag alone,
        /// and a move sends only PtrFlagsMove; buttons other than left, right and middle add no
        /// button flag.
        /// </summary>
        public void OnMouseEvent(MouseEventTypes eventType, MouseEventArgs e) {
            PointerFlags flags = PointerFlags.PtrFlagsNone;
            switch (eventType) {
                case MouseEventTypes.MouseMove:
                    flags = PointerFlags.PtrFlagsMove;
                    break;
                case MouseEventTypes.MouseDown:
                    flags = PointerFlags.PtrFlagsDown;
                    switch (e.Button) {
                        case MouseButtons.Left:
                            flags |= PointerFlags.PtrFlagsButton1;
                            break;
                        case MouseButtons.Right:
                            flags |= PointerFlags.PtrFlagsButton2;
                            break;
                        case MouseButtons.Middle:
                            flags |= PointerFlags.PtrFlagsButton3;
                            break;
                        default:
                            break;
                    }
                    break;
                case MouseEventTypes.MouseUp:
                    // No PtrFlagsDown here, which is what marks the event as a release.
                    switch (e.Button) {
                        case MouseButtons.Left:
                            flags |= PointerFlags.PtrFlagsButton1;
                            break;
                        case MouseButtons.Right:
                            flags |= PointerFlags.PtrFlagsButton2;
                            break;
                        case MouseButtons.Middle:
                            flags |= PointerFlags.PtrFlagsButton3;
                            break;
                        default:
                            break;
                    }
                    break;
                case MouseEventTypes.MouseWheel:
                    // Only the sign of Delta is used and zero counts as positive: a negative delta
                    // sends 0x0200|0x0100|0x0078 = 0x0378, any other sends 0x0200|0x0088 = 0x0288,
                    // whatever the size of the turn.
                    if (e.Delta < 0)
                        flags = PointerFlags.PtrFlagsWheel | PointerFlags.PtrFlagsWheelNegative |
                                PointerFlags.WheelRotationData1;
                    else
                        flags = PointerFlags.PtrFlagsWheel | PointerFlags.WheelRotationData2;
                    break;
                default:
                    break;
            }
            // The casts keep only the low 16 bits, so a coordinate of -1 arrives as 65535.
            rdp.SendInputMouseEvent((ushort)flags, (ushort)e.X, (ushort)e.Y);
        }

        public void OnKeyboardEvent(KeyboardEventTypes keyboardFlags,ushort keyCode)
        {
            rdp.SendInputKeyboardEvent((ushort)keyboardFlags, keyCode);
        }

        public void OnKeyboardEventUnicode(KeyboardEventTypes keyboardFlags, ushort keyCode)
        {
            // Takes the same flag set as OnKeyboardEvent but forwards it to the session's Unicode
            // input call.
            rdp.SendInputKeyboardEventUnicode((ushort)keyboardFlags, keyCode);
        }

        private void ThreadProc(RDP rdp)
        {
            while (_procRunning)
            {
                // Stops the thread as soon as the session reports a failed check, even if
                // _procRunning is still true.
                if (!rdp.CheckFileDescriptor())
                    return;
                Thread.Sleep(10);
            }
        }

    #region RDPCore implement

        void IUpdate.BeginPaint(rdpContext* context) {
            // Queue mode keeps no per-frame state, so neither the counter reset nor the event
            // happens.
            if (QueueMode)
                return;
            _updatecount = 0;
            if(BeginPaint != null)
                BeginPaint(this, EventArgs.Empty);
        }

        void IUpdate.EndPaint(rdpContext* context) {
            // Without a NewRdpElement subscriber the queue is left intact and is delivered at a
            // later EndPaint that has one.
            if (!QueueMode &&_updatecount > 0 && NewRdpElement != null) {
                foreach (var orderkv in _bitmaplist.Values) {
                    _rwl.AcquireReaderLock(-1);
                    try {
                        // Handlers get a clone of the queued bitmap, and the arguments are
                        // disposed as soon as they return, so handlers should not keep them.
                        var rdaselement = new RDPEventArgs(orderkv.OrderId, RDPEventArgs.RDPEventTypes.DrawBitmap,
                            (Bitmap)orderkv.Bitmap.Clone(), orderkv.Rectangle);
                        if (NewRdpElement != null)
                            NewRdpElement(this, rdaselement);
                        rdaselement.Dispose();
                        rdaselement = null;
                        // The queued entry is disposed here after delivery; the list itself is
                        // cleared once the loop ends.
                        orderkv.Dispose();
                    }
                    catch (Exception) {
                        throw;
                    }
                    finally {
                        _rwl.ReleaseReaderLock();
                    }
                }
                _bitmaplist.Clear();
                _updatecount = 0;
            }
            // Raised in both modes, after any queued bitmaps have been delivered.
            if (EndPaint != null)
                EndPaint(this, EventArgs.Empty);
        }

        void IUpdate.ConnectStateUpdate(rdpContext* context, VeldatecConnectstates state, VeldatecConnectreasons reason) {
            if(!noconnectstateupdate && ConnectState != null)
                ConnectState(this, new ConnectStateEventArgs(state, reason));
        }


        void IUpdate.SetBounds(rdpContext* context, rdpBounds* bounds) {
            // Like the other handlers that only write their name to the console, this one has no
            // effect on the buffer or on any event.
            Console.WriteLine("IUpdateSetBounds");
        }

        void IUpdate.Synchronize(rdpContext* context) {
            Console.WriteLine("IUpdateSynchronize");
        }

        void IUpdate.DesktopResize(rdpContext* context) {
            Console.WriteLine("IUpdateDesktopResize");
        }

        private void AddBitmapToQueue(Bitmap addBitmap, Rectangle Bitmaprectangle,bool checkclip) {
            // Empty rectangles are dropped before any locking.
            if (Bitmaprectangle.Width <= 0 || Bitmaprectangle.Height <= 0)
                return;

            // With a 1000 ms timeout, ReaderWriterLock throws an ApplicationException if the lock
            // cannot be taken in time.
            _rwl.AcquireWriterLock(1000);

            try {

                // Queued entries whose rectangle lies wholly inside the new one are removed, since
                // the new bitmap paints over them: with a new rectangle (0,0,100,100), a queued
                // (10,10,50,50) goes, but (90,90,20,20) stays because it sticks out.
                if(checkclip)
                {
                    var temlist = new List<BitmapOrderData>();
                    foreach (var bitmap in _bitmaplist.Values) {
                        if(Bitmaprectangle.Contains(bitmap.Rectangle))
                            temlist.Add(bitmap);
                    }

                    foreach(var tl in temlist)
                    {
                        _bitmaplist.Remove(tl.OrderId);
                        // Keeps the counter equal to the net number of bitmaps added this cycle.
                        _updatecount--;
                    }
                }

                // The bitmap is stored as given, not copied, so the queue now owns it until
                // EndPaint disposes it.
                var bitmapOrderData = new BitmapOrderData(newid(), addBitmap, Bitmaprectangle);
                _bitmaplist.Add(bitmapOrderData.OrderId, bitmapOrderData);
                _updatecount++;
            }
            catch (Exception) {
                throw;
            }
            finally {
                _rwl.ReleaseWriterLock();
            }
        }

        void IUpdate.Palette(rdpContext* context, PaletteUpdate* palette) {
            Console.WriteLine("IUpdatePalette");
        }

        void IUpdate.PlaySound(rdpContext* context, PlaySoundUpdate* playSound) {
        }

        void IUpdate.SurfaceBits(rdpContext* context, SurfaceBits* surfaceBits) {
            Console.WriteLine("IUpdateSurfaceBits");
            SurfaceBitsCommand cmd = new SurfaceBitsCommand();
            cmd.Read(surfaceBits);
            // In queue mode the pixels are copied into the buffer, so the decoded bitmap can be
            // disposed at once; otherwise ownership passes to the queue.
            if (QueueMode) {
                PaintToBuffer(cmd.Bitmap, Color.Empty, cmd.Rectangle);
                cmd.Bitmap.Dispose();
            } else
                AddBitmapToQueue(cmd.Bitmap, cmd.Rectangle, true);
        }

        /// <summary>
        /// In queue mode, draws a bitmap (or, without one, a filled rectangle) into the buffer
        /// bitmap and adds its rectangle to the dirty list that GetBufferdBitmaps reads.
        /// </summary>
        private void PaintToBuffer(Bitmap bitmap, Color color, Rectangle rectangle) {
            // Returning early when there is no buffer still releases the lock, because the return
            // sits inside the try.
            _rwl.AcquireWriterLock(1000);
            try {
                if (_bufferbitmap == null)
                    return;
                using (var graphics = Graphics.FromImage(_bufferbitmap)) {
                    if (bitmap != null)
                        graphics.DrawImageUnscaled(bitmap, rectangle.Location);
                    else
                        using (var brush = new SolidBrush(color))
                            graphics.FillRectangle(brush, rectangle);
                }
                // The dirty rectangle is clipped to the buffer: a fill at (1000,700,100,100) on a
                // 1024x768 buffer is recorded as (1000,700,24,68).
                _queuelist.Add(Rectangle.Intersect(rectangle, new Rectangle(Point.Empty, _bufferbitmap.Size)));
            }
            finally {
                _rwl.ReleaseWriterLock();
            }
        }

        void IPrimaryUpdate.DstBlt(rdpContext* context, DstBltOrder* dstblt) {
            Console.WriteLine("IPrimaryUpdateDstBlt");
        }

        void IPrimaryUpdate.PatBlt(rdpContext* context, PatBltOrder* patblt) {
            Console.WriteLine("IPrimaryUpdatePatBlt");
        }

        void IPrimaryUpdate.ScrBlt(rdpContext* context, ScrBltOrder* scrblt) {
            Console.WriteLine("IPrimaryUpdateScrBlt");
        }

        void IPrimaryUpdate.OpaqueRect(rdpContext* context, OpaqueRectOrder* opaqueRect) {
            if (_clrconv.Equals(IntPtr.Zero))
                _clrconv = RDP.pcsagrdp_clrconv_new(0x00000003);
            // The order's colour is converted from 16 to 32 bits through the cached converter
            // before being turned into a Color.
            var color = RDP.pcsagrdp_color_convert_rgb(opaqueRect->color, 16, 32, _clrconv);
            Color colorObj = Color.FromArgb((int) color);
            // The buffer paint happens only in queue mode, but the DrawRectangle event after it is
            // raised in both modes.
            if (QueueMode)
                PaintToBuffer(null, colorObj, new Rectangle(opaqueRect->nLeftRect, opaqueRect->nTopRect, opaqueRect->nWidth, opaqueRect->nHeight));
            var aselement = new RDPEventArgs(newid(), RDPEventArgs.RDPEventTypes.DrawRectangle, colorObj,
                new Rectangle(opaqueRect->nLeftRect, opaqueRect->nTopRect, opaqueRect->nWidth,
                    opaqueRect->nHeight));
            if(NewRdpElement != null)
                NewRdpElement(this, aselement);
            aselement.Dispose();
            aselement = null;
        }

        /// <summary>
        /// The orders handled from here to the end of the class are accepted and dropped without
        /// drawing, queueing or raising anything.
        /// </summary>
        void IPrimaryUpdate.DrawNineGrid(rdpContext* context, DrawNineGridOrder* drawNineGrid) {
        }

        void IPrimaryUpdate.MultiDstBlt(rdpContext* context, MultiDstBltOrder* multi_dstblt) {
        }

        void IPrimaryUpdate.MultiPatBlt(rdpContext* context, MultiPatBltOrder* multi_patblt) {
        }

        void IPrimaryUpdate.MultiScrBlt(rdpContext* context, MultiScrBltOrder* multi_scrblt) {
        }

        void IPrimaryUpdate.MultiOpaqueRect(rdpContext* context, MultiOpaqueRectOrder* multi_opaque_rect) {
      }

        void IPrimaryUpdate.MultiDrawNineGrid(rdpContext* context, MultiDrawNineGridOrder* multi_draw_nine_grid) {
        }

        void IPrimaryUpdate.LineTo(rdpContext* context, LineToOrder* line_to) {
            Console.WriteLine("IPrimaryUpdateLineTo");
        }

        void IPrimaryUpdate.Polyline(rdpContext* context, PolylineOrder* polyline) {
            Console.WriteLine("IPrimaryUpdatePolyline");
        }

        void IPrimaryUpdate.MemBlt(rdpContext* context, MemBltOrder* memblt) {
        }

        void IPrimaryUpdate.Mem3Blt(rdpContext* context, Mem3BltOrder* mem3blt) {
        }

        void IPrimaryUpdate.SaveBitmap(rdpContext* context, SaveBitmapOrder* save_bitmap) {
        }

        void IPrimaryUpdate.GlyphIndex(rdpContext* context, GlyphIndexOrder* glyph_index) {
        }

        void IPrimaryUpdate.FastIndex(rdpContext* context, FastIndexOrder* fast_index) {
        }

        void IPrimaryUpdate.FastGlyph(rdpContext* context, FastGlyphOrder* fast_glyph) {
        }

        void IPrimaryUpdate.PolygonSC(rdpContext* context, PolygonSCOrder* polygon_sc) {
        }

        void IPrimaryUpdate.PolygonCB(rdpContext* context, PolygonCBOrder* polygon_cb) {
        }

        void IPrimaryUpdate.EllipseSC(rdpContext* context, EllipseSCOrder* ellipse_sc) {
        }

        void IPrimaryUpdate.EllipseCB(rdpContext* context, EllipseCBOrder* ellipse_cb) {
        }
    #endregion
    }

}
