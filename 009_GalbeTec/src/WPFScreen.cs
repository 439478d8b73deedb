/*
 * Wraps Windows Forms screen objects so a WPF program can find the monitor a window or element is
 * on and read that monitor's areas in WPF units, then uses those areas to clamp a window's size
 * and position. Each WPFScreen holds one Forms Screen, and every static lookup builds a new
 * wrapper. Pixel values are converted with ratios between WPF's primary work area and the Forms
 * primary working area, and these are read again on each property access. The FitOntoScreen
 * overloads read a working area first, then write size limits, size and position in a fixed order.
 * RenderToBitmap draws any visual into a RenderTargetBitmap through a VisualBrush.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Interop;


namespace GalbeTec
{
    public class WPFScreen
    {
        /// <summary>
        /// The wrapped Forms screen, set once in the constructor and read by every instance
        /// property.
        /// </summary>
        private readonly Screen m_Screen;


        /// <summary>
        /// Gets a collection of all display devices
        /// </summary>
        public static List<WPFScreen> AllScreens()
        {
            List<WPFScreen> Screens = null;

            Screens = new List<WPFScreen>();
            // Adds one wrapper per entry of Screen.AllScreens, in the same order, to a list that
            // is new on each call.
            foreach (Screen screen in System.Windows.Forms.Screen.AllScreens)
            {
                Screens.Add(new WPFScreen(screen));
            }

            return Screens;
        }

        /// <summary>
        /// Gets the screen on which this window will be displayed
        /// </summary>
        public static WPFScreen GetScreenFrom(Window window)
        {
            // WindowInteropHelper supplies the native handle, and Screen.FromHandle picks the
            // monitor that holds that window.
            WindowInteropHelper Helper = new WindowInteropHelper(window);
            return new WPFScreen(System.Windows.Forms.Screen.FromHandle(Helper.Handle));
        }

        /// <summary>
        /// Gets the screen on which the specified FrameworkElement will be displayed
        /// </summary>
        public static WPFScreen GetScreenFromElement(FrameworkElement Element)
        {
            Window window = FindParentWindow(Element);
            // An element with no Window among its parents falls back to the primary screen instead
            // of returning null.
            if (window == null) return WPFScreen.Primary;
            return GetScreenFrom(window);
        }


        public static Window FindParentWindow(FrameworkElement Element)
        {
            Window window = null;

            window = null;
            // Walks up the logical tree through Parent and stops when a parent is not a
            // FrameworkElement, so the loop ends with null if no Window is reached.
            while (Element != null)
            {
                if (Element is Window) return (Window)Element;
                Element = Element.Parent as FrameworkElement;
            }

            return window;

        }


        /// <summary>
        /// Gets the device that is considered the primary screen
        /// </summary>
        public static WPFScreen Primary
        {
            // Builds a new wrapper on each read, so two reads never return the same reference.
            get { return new WPFScreen(System.Windows.Forms.Screen.PrimaryScreen); }
        }

        internal WPFScreen(Screen screen)
        {
            m_Screen = screen;
        }

        /// <summary>
        /// Gets the full area of the device
        /// </summary>
        public Rect DeviceBounds
        {
            get
            {
                // Forms bounds are in device pixels, and the scale turns them into WPF units. For
                // example, a WPF work area width of 1280 over a Forms working width of 1920 gives
                // about 0.667, so an X of 1920 becomes 1280.
                double X = (m_Screen.Bounds.X * PrimaryScreenXScale());
                double Y = (m_Screen.Bounds.Y * PrimaryScreenYScale());
                double Height = m_Screen.Bounds.Height * PrimaryScreenXScale();
                return new Rect(X, Y,  m_Screen.Bounds.Width * PrimaryScreenXScale(), Height);
            }
        }

        /// <summary>
        /// The ratio comes from the primary screen alone, so every wrapper applies the same factor
        /// whichever monitor it wraps.
        /// </summary>
        public static double PrimaryScreenXScale()
        {
            return SystemParameters.WorkArea.Width / Screen.PrimaryScreen.WorkingArea.Width;
        }

        public static double PrimaryScreenYScale()
        {
            return SystemParameters.WorkArea.Height / Screen.PrimaryScreen.WorkingArea.Height;
        }

        /// <summary>
        /// Gets the working area of the device
        /// </summary>
        public Rect WorkingArea
        {
            get
            {
                // This uses the same conversion as DeviceBounds, applied to the working area,
                // which is the part left free of docked bars.
                double X = (m_Screen.WorkingArea.X * PrimaryScreenXScale());
                double Y = (m_Screen.WorkingArea.Y * PrimaryScreenYScale());
                double Height = m_Screen.WorkingArea.Height * PrimaryScreenXScale(); 
                return new Rect(X, Y, m_Screen.WorkingArea.Width * PrimaryScreenXScale(), Height);
            }
        }

        private Rect GetRect(System.Drawing.Rectangle value)
        {
            double X = value.X;
            double Y = value.Y;
            double Height = value.Height;
            return new Rect() { X = X, Y = Y, Width = value.Width, Height = Height };
        }

        /// <summary>
        /// Gets a value indicating whether this is the primary device
        /// </summary>
        public Boolean IsPrimary
        {
            get { return m_Screen.Primary; }
        }

        /// <summary>
        /// Gets the device name
        /// </summary>
        public string DeviceName
        {
            get { return m_Screen.DeviceName; }
        }

        /// <summary>
        /// Fit a window so that it does not hang outside the screen boundaries. If a window is banging outside the visible area maximum height and max width are appropriately resized accounting
        /// for the screen location (x,y)
        /// </summary>
        public static void FitOntoScreen(Window win)
        {
            // Fits an owned window onto its owner's monitor, so a dialog stays on the same screen
            // as the window that opened it.
            Window ParentWindow = win;
            if (win.Owner != null)
            {
                ParentWindow = win.Owner;
            }
            Rect ScreenArea = GetScreenFrom(ParentWindow).WorkingArea;
            // When SizeToContent drives the height and the window already equals the screen height
            // exactly, the method returns before any limit or position changes.
            if (win.SizeToContent == SizeToContent.Height || win.SizeToContent == SizeToContent.WidthAndHeight)
            {
                if (win.Height == ScreenArea.Height)
                {
                    return;
                }
            }
            if (win.SizeToContent == SizeToContent.Width || win.SizeToContent == SizeToContent.WidthAndHeight)
            {
                if (win.Width == ScreenArea.Width)
                {
                    return;
                }
            }
            // The maximum limits are set before the size checks below, so the window cannot later
            // grow past the screen area.
            win.MaxHeight = ScreenArea.Height;
            win.MaxWidth = ScreenArea.Width;
            if (win.Height > ScreenArea.Height)
            {
                // MinHeight is lowered first because WPF never renders a window smaller than
                // MinHeight, so assigning a smaller Height alone would not shrink it.
                if (win.MinHeight > ScreenArea.Height)
                {
                    win.MinHeight = ScreenArea.Height;
                }
                win.Height = ScreenArea.Height;
                win.Top = ScreenArea.Top;
            }
            if (win.Width > ScreenArea.Width)
            {
                if (win.MinWidth > ScreenArea.Width)
                {
                    win.MinWidth = ScreenArea.Width;
                }
                win.Width = ScreenArea.Width;
                win.Left = ScreenArea.Left;
            }
            // A Top outside the screen's vertical span is moved to the top edge, and the next
            // checks then shift the window up or left so its far edge fits. For example, with a
            // screen at top 0 and height 1040, a 400-high window at Top 800 ends past 1040, so Top
            // becomes 640.
            if (win.Top < ScreenArea.Top || win.Top > ScreenArea.Bottom)
            {
                win.Top = ScreenArea.Top;
            }
            if (win.Left < ScreenArea.Left || win.Left > ScreenArea.Right)
            {
                win.Left = ScreenArea.Left;
            }
            if (win.Top + win.Height > (ScreenArea.Top + ScreenArea.Height))
            {
                win.Top = ScreenArea.Bottom - win.Height;
            }
            if (win.Left + win.Width > (ScreenArea.Left + ScreenArea.Width))
            {
                win.Left = ScreenArea.Right - win.Width;
            }
        }

        /// <summary>
        /// Variant for a SizeChanged handler. It takes the size from the event instead of
        /// win.Height and win.Width, and it looks up the screen from win itself, not from its
        /// owner.
        /// </summary>
        public static void FitOntoScreen(Window win, SizeChangedEventArgs e)
        {
            Rect ScreenArea = GetScreenFrom(win).WorkingArea;
            if (win.SizeToContent == SizeToContent.Height || win.SizeToContent == SizeToContent.WidthAndHeight)
            {
                if (e.NewSize.Height == ScreenArea.Height)
                {
                    return;
                }
            }
            if (win.SizeToContent == SizeToContent.Width || win.SizeToContent == SizeToContent.WidthAndHeight)
            {
                if (e.NewSize.Width == ScreenArea.Width)
                {
                    return;
                }
            }
            win.MaxHeight = ScreenArea.Height;
            win.MaxWidth = ScreenArea.Width;

            // These hold the size reported by the event, and the edge checks at the end of the
            // method use them.
            double Height = e.NewSize.Height;
            double Width = e.NewSize.Width;

            if (Height > ScreenArea.Height)
            {
                if (win.MinHeight > ScreenArea.Height)
                {
                    win.MinHeight = ScreenArea.Height;
                }
                win.Height = ScreenArea.Height;
                win.Top = ScreenArea.Top;
            }
            if (Width > ScreenArea.Width)
            {
                if (win.MinWidth > ScreenArea.Width)
                {
                    win.MinWidth = ScreenArea.Width;
                }
                win.Width = ScreenArea.Width;
                win.Left = ScreenArea.Left;
            }
            if (win.Top < ScreenArea.Top || win.Top > ScreenArea.Bottom)
            {
                win.Top = ScreenArea.Top;
            }
            if (win.Left < ScreenArea.Left || win.Left > ScreenArea.Right)
            {
                win.Left = ScreenArea.Left;
            }
            if (win.Top + Height > (ScreenArea.Top + ScreenArea.Height))
            {
                win.Top = ScreenArea.Bottom - Height;
            }
            if (win.Left + Width > (ScreenArea.Left + ScreenArea.Width))
            {
                win.Left = ScreenArea.Right - Width;
            }
        }

        //
        // Summary:
        //     Converts a visual object into a bitmap.
        //
        // Returns:
        //     A new bitmap of the render output.
        public static System.Windows.Media.Imaging.BitmapSource RenderToBitmap(System.Windows.Media.Visual ItemToRender, 
            int PixelWidth, int PixelHeight, System.Windows.Media.PixelFormat PixelFormat, double DPI_X=96, double DPI_Y=96)
        {
            // The descendant bounds set the area the brush fills; an empty result, when nothing is
            // drawn, falls back to 32 by 32 units.
            Rect bounds = System.Windows.Media.VisualTreeHelper.GetDescendantBounds(ItemToRender);
            if (bounds.IsEmpty) bounds = new Rect(0, 0, 32, 32);
            System.Windows.Media.Imaging.RenderTargetBitmap renderTargetBitmap = new System.Windows.Media.Imaging.RenderTargetBitmap(PixelWidth, PixelHeight, DPI_X, DPI_Y, PixelFormat);
            System.Windows.Media.DrawingVisual drawingVisual = new System.Windows.Media.DrawingVisual();
            using (System.Windows.Media.DrawingContext drawingContext = drawingVisual.RenderOpen())
            {
                System.Windows.Media.VisualBrush brush = new System.Windows.Media.VisualBrush(ItemToRender);
                // The rectangle is placed at the origin and sized to the bounds, so the visual is
                // drawn without its own offset. Anything beyond PixelWidth by PixelHeight at the
                // given DPI is cut off. At 96 DPI one unit equals one pixel, while at 192 DPI a
                // 100-unit visual covers 200 pixels.
                drawingContext.DrawRectangle(brush, null, new Rect(new Point(), bounds.Size));
            }

            // Rendering comes after the using block closes the DrawingContext, because the drawing
            // is only committed to the DrawingVisual when the context closes.
            renderTargetBitmap.Render(drawingVisual);

            return renderTargetBitmap;
        }

        public static System.Windows.Media.Imaging.BitmapSource RenderToBitmap(System.Windows.Media.Visual ItemToRender,
            int PixelWidth, int PixelHeight, double DPI_X = 96, double DPI_Y = 96)
        {
            // Defaults to Pbgra32, the premultiplied 32-bit BGRA format that RenderTargetBitmap
            // accepts.
            return RenderToBitmap(ItemToRender, PixelWidth, PixelHeight, System.Windows.Media.PixelFormats.Pbgra32, DPI_X, DPI_Y);
        }


    }
}
