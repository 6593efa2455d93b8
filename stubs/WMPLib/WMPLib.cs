// Stand-in for the Windows Media Player interop (WMPLib) and its ActiveX control (AxWMPLib).
// It plays nothing: it keeps the playlist and reports the play states a player goes through.
using System;
using System.Collections.Generic;
using System.Threading;

namespace WMPLib
{
    public enum WMPPlayState
    {
        wmppsUndefined = 0,
        wmppsStopped = 1,
        wmppsPlaying = 3,
        wmppsMediaEnded = 8,
        wmppsReady = 10
    }

    public interface IWMPMedia
    {
        string sourceURL { get; }
    }

    public interface IWMPPlaylist
    {
        int count { get; }
        void appendItem(IWMPMedia media);
    }

    public interface IWMPError
    {
        int errorCount { get; }
    }
}

namespace AxWMPLib
{
    using WMPLib;

    public class _WMPOCXEvents_PlayStateChangeEvent
    {
        public int newState;

        public _WMPOCXEvents_PlayStateChangeEvent(int newState)
        {
            this.newState = newState;
        }
    }

    public delegate void _WMPOCXEvents_PlayStateChangeEventHandler(object sender, _WMPOCXEvents_PlayStateChangeEvent e);

    /// <summary>
    /// A player without sound output: setting URL starts the playlist on a worker, which reports
    /// Playing, then MediaEnded for each item, and Stopped when the playlist is empty.
    /// </summary>
    public class AxWindowsMediaPlayer : IDisposable
    {
        private class Media : IWMPMedia
        {
            public string sourceURL { get; set; }
        }

        private class Playlist : IWMPPlaylist
        {
            public readonly Queue<IWMPMedia> Items = new Queue<IWMPMedia>();
            public int count { get { lock (Items) return Items.Count; } }
            public void appendItem(IWMPMedia media) { lock (Items) Items.Enqueue(media); }
        }

        private class Errors : IWMPError
        {
            public int errorCount { get; set; }
        }

        private readonly Playlist playlist = new Playlist();
        private readonly Errors errors = new Errors();
        private WMPPlayState state = WMPPlayState.wmppsUndefined;
        private Thread worker;
        private string url;

        public event _WMPOCXEvents_PlayStateChangeEventHandler PlayStateChange;
        public event EventHandler ErrorEvent;

        /// <summary>Time one item "plays".</summary>
        public static TimeSpan PlayTime = TimeSpan.FromMilliseconds(300);

        public bool Enabled { get; set; }
        public WMPPlayState playState { get { return state; } }
        /// <summary>
        /// Assigning a playlist is ignored here, unlike Windows Media Player, which makes the
        /// assigned playlist the current one.
        /// </summary>
        public IWMPPlaylist currentPlaylist { get { return playlist; } set { } }
        public IWMPError Error { get { return errors; } }

        public string URL
        {
            get { return url; }
            set
            {
                url = value;
                lock (playlist.Items)
                {
                    playlist.Items.Clear();
                    playlist.Items.Enqueue(newMedia(value));
                }
                if (worker == null || !worker.IsAlive)
                {
                    worker = new Thread(Run);
                    worker.IsBackground = true;
                    worker.Start();
                }
            }
        }

        public IWMPMedia newMedia(string url)
        {
            return new Media { sourceURL = url };
        }

        private void Run()
        {
            while (true)
            {
                IWMPMedia item;
                lock (playlist.Items)
                {
                    if (playlist.Items.Count == 0)
                    {
                        break;
                    }
                    item = playlist.Items.Dequeue();
                }
                if (!System.IO.File.Exists(item.sourceURL))
                {
                    errors.errorCount++;
                    ErrorEvent?.Invoke(this, EventArgs.Empty);
                    continue;
                }
                // Opening the file takes a moment, as in a real player.
                Thread.Sleep(50);
                Report(WMPPlayState.wmppsPlaying);
                Thread.Sleep(PlayTime);
                Report(WMPPlayState.wmppsMediaEnded);
            }
            Report(WMPPlayState.wmppsStopped);
        }

        private void Report(WMPPlayState newState)
        {
            state = newState;
            // The event is raised on the worker thread, unlike the ActiveX control, which raises
            // its events on the thread that owns it.
            PlayStateChange?.Invoke(this, new _WMPOCXEvents_PlayStateChangeEvent((int)newState));
        }

        public void Dispose()
        {
        }
    }
}
