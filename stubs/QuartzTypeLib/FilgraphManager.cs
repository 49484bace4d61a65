// Plain stand-in for DirectShow's filter graph (QuartzTypeLib), which can't be had here: it keeps
// the graph's state (file, running or stopped, position, window settings, queued events) but
// decodes and shows nothing, so a file "plays" until it is stopped. Written for the program's
// callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.IO;

namespace QuartzTypeLib
{
    public interface IMediaControl
    {
        void Run();
        void Pause();
        void Stop();
        void RenderFile(string strFilename);
    }

    public interface IBasicAudio
    {
        int Volume { get; set; }
        int Balance { get; set; }
    }

    public interface IVideoWindow
    {
        int Owner { get; set; }
        int WindowStyle { get; set; }
        int Visible { get; set; }
        void SetWindowPosition(int Left, int Top, int Width, int Height);
    }

    public interface IMediaEvent
    {
        void GetEvent(out int lEventCode, out int lParam1, out int lParam2, int msTimeout);
        void FreeEventParams(int lEvCode, int lParam1, int lParam2);
    }

    public interface IMediaEventEx : IMediaEvent
    {
        void SetNotifyWindow(int hwnd, int lMsg, int lInstanceData);
    }

    public interface IMediaPosition
    {
        double Duration { get; }
        double CurrentPosition { get; set; }
    }

    public class FilgraphManager : IMediaControl, IBasicAudio, IVideoWindow, IMediaEventEx, IMediaPosition
    {
        private readonly Queue<int> _events = new Queue<int>();
        private string _file;
        private bool _running;

        /// <summary>Remembers the file; a missing file fails as the real graph does.</summary>
        public void RenderFile(string strFilename)
        {
            if (!File.Exists(strFilename))
            {
                throw new FileNotFoundException("Cannot render the file.", strFilename);
            }
            _file = strFilename;
        }

        public void Run()
        {
            if (_file == null)
            {
                throw new InvalidOperationException("No file is rendered.");
            }
            _running = true;
        }

        public void Pause()
        {
            _running = false;
        }

        public void Stop()
        {
            _running = false;
        }

        public bool IsRunning { get { return _running; } }

        public int Volume { get; set; }
        public int Balance { get; set; }

        public int Owner { get; set; }
        public int WindowStyle { get; set; }
        public int Visible { get; set; }
        public int Left { get; private set; }
        public int Top { get; private set; }
        public int Width { get; private set; }
        public int Height { get; private set; }

        public void SetWindowPosition(int Left, int Top, int Width, int Height)
        {
            this.Left = Left;
            this.Top = Top;
            this.Width = Width;
            this.Height = Height;
        }

        /// <summary>Takes the next queued event; an empty queue fails as the real graph does after its time-out.</summary>
        public void GetEvent(out int lEventCode, out int lParam1, out int lParam2, int msTimeout)
        {
            if (_events.Count == 0)
            {
                throw new TimeoutException("No graph event is queued.");
            }
            lEventCode = _events.Dequeue();
            lParam1 = 0;
            lParam2 = 0;
        }

        public void FreeEventParams(int lEvCode, int lParam1, int lParam2)
        {
        }

        public void SetNotifyWindow(int hwnd, int lMsg, int lInstanceData)
        {
        }

        /// <summary>Nothing is decoded, so no length is known.</summary>
        public double Duration { get { return 0d; } }

        public double CurrentPosition { get; set; }
    }
}
