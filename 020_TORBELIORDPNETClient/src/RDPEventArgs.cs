using System;
using System.Drawing;

namespace TORBELIO.RDPNET.Client {
    /// <summary>
    /// One drawing element for listeners: a bitmap or a filled rectangle at a desktop position.
    /// Dispose frees the bitmap.
    /// </summary>
    public class RDPEventArgs : EventArgs, IDisposable {
        public enum RDPEventTypes {
            DrawBitmap,
            DrawRectangle
        }

        public long OrderId { get; private set; }
        public RDPEventTypes EventType { get; private set; }
        public Bitmap Bitmap { get; private set; }
        public Color Color { get; private set; }
        public Rectangle Rectangle { get; private set; }

        public RDPEventArgs(long orderId, RDPEventTypes eventType, Bitmap bitmap, Rectangle rectangle) {
            OrderId = orderId;
            EventType = eventType;
            Bitmap = bitmap;
            Rectangle = rectangle;
        }

        public RDPEventArgs(long orderId, RDPEventTypes eventType, Color color, Rectangle rectangle) {
            OrderId = orderId;
            EventType = eventType;
            Color = color;
            Rectangle = rectangle;
        }

        public void Dispose() {
            if (Bitmap != null) {
                Bitmap.Dispose();
                Bitmap = null;
            }
        }
    }

    public class ConnectStateEventArgs : EventArgs {
        public VeldatecConnectstates CurrentState { get; private set; }
        public VeldatecConnectreasons CurrentReason { get; private set; }

        public ConnectStateEventArgs(VeldatecConnectstates state, VeldatecConnectreasons reason) {
            CurrentState = state;
            CurrentReason = reason;
        }
    }

    /// <summary>A bitmap queued for the next EndPaint, keyed by its order id.</summary>
    public class BitmapOrderData : IDisposable {
        public long OrderId { get; private set; }
        public Bitmap Bitmap { get; private set; }
        public Rectangle Rectangle { get; private set; }

        public BitmapOrderData(long orderId, Bitmap bitmap, Rectangle rectangle) {
            OrderId = orderId;
            Bitmap = bitmap;
            Rectangle = rectangle;
        }

        public void Dispose() {
            if (Bitmap != null) {
                Bitmap.Dispose();
                Bitmap = null;
            }
        }
    }
}
