// Stand-in for the Android members of Xamarin.Essentials (Platform, FileSystem, Share, MainThread,
// FilePicker, Browser, Clipboard, Permissions). Calls that would leave the app are written to the
// phone's log; the file picker is answered by the Device.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Phone = global::Android.App.Phone;

namespace Xamarin.Essentials
{
    public static class Platform
    {
        /// <summary>
        /// Does nothing here; the real Init keeps the activity for later Essentials calls.
        /// </summary>
        public static void Init(global::Android.App.Activity activity, global::Android.OS.Bundle bundle)
        {
        }

        public static void OnRequestPermissionsResult(int requestCode, string[] permissions, global::Android.Content.PM.Permission[] grantResults)
        {
        }
    }

    public static class Permissions
    {
    }

    public static class FileSystem
    {
        public static string CacheDirectory
        {
            get
            {
                // Kept under Phone.DataDir here; the real value is the app's Android cache
                // directory.
                var dir = Path.Combine(Phone.DataDir, "cache");
                Directory.CreateDirectory(dir);
                return dir;
            }
        }
    }

    public class ShareFile
    {
        public ShareFile(string fullPath)
        {
            FullPath = fullPath;
        }

        public string FullPath { get; }
    }

    public class ShareFileRequest
    {
        public string Title { get; set; }
        public ShareFile File { get; set; }
    }

    public static class Share
    {
        public static Task RequestAsync(ShareFileRequest request)
        {
            // Only logged; the real call opens the system share sheet.
            Phone.AddLog("share: " + request.Title + " " + request.File?.FullPath);
            return Task.CompletedTask;
        }
    }

    public static class MainThread
    {
        public static void BeginInvokeOnMainThread(Action action)
        {
            // Always queued here; the real call runs the action at once when already on the main
            // thread.
            Phone.Post(action);
        }
    }

    public class DevicePlatform
    {
        readonly string name;

        DevicePlatform(string name)
        {
            this.name = name;
        }

        public static DevicePlatform Android { get; } = new DevicePlatform("Android");

        public override string ToString() => name;
    }

    public class FilePickerFileType
    {
        public FilePickerFileType(IDictionary<DevicePlatform, IEnumerable<string>> fileTypes)
        {
            FileTypes = fileTypes;
        }

        public IDictionary<DevicePlatform, IEnumerable<string>> FileTypes { get; }
    }

    public class PickOptions
    {
        public string PickerTitle { get; set; }
        public FilePickerFileType FileTypes { get; set; }
    }

    public class FileResult
    {
        public FileResult(string fullPath)
        {
            FullPath = fullPath;
        }

        public string FullPath { get; }

        public string FileName => Path.GetFileName(FullPath);

        public Task<Stream> OpenReadAsync() => Task.FromResult<Stream>(File.OpenRead(FullPath));
    }

    public static class FilePicker
    {
        static readonly object sync = new object();
        static TaskCompletionSource<FileResult> pending;

        /// <summary>
        /// Answers with the path the Device queued (Phone.NextPick) if there is one; otherwise the
        /// picker stays open until the Device answers it through <see cref="Answer"/>.
        /// </summary>
        public static Task<FileResult> PickAsync(PickOptions options = null)
        {
            lock (sync)
            {
                Phone.AddLog("picker: " + options?.PickerTitle);
                var queued = Phone.NextPick;
                if (queued != null)
                {
                    Phone.NextPick = null;
                    return Task.FromResult(new FileResult(queued));
                }
                pending?.TrySetResult(null);
                pending = new TaskCompletionSource<FileResult>(TaskCreationOptions.RunContinuationsAsynchronously);
                return pending.Task;
            }
        }

        /// <summary>Stand-in only: answers the open picker with a path, or null to cancel.</summary>
        public static bool Answer(string path)
        {
            TaskCompletionSource<FileResult> tcs;
            lock (sync)
            {
                tcs = pending;
                pending = null;
            }
            if (tcs == null)
                return false;
            tcs.TrySetResult(path == null ? null : new FileResult(path));
            return true;
        }
    }

    public static class Browser
    {
        public static Task OpenAsync(string uri)
        {
            // Only logged; the real call opens the address in a browser.
            Phone.AddLog("browser: " + uri);
            return Task.CompletedTask;
        }
    }

    public static class Clipboard
    {
        public static string Text { get; private set; }

        public static Task SetTextAsync(string text)
        {
            Text = text;
            Phone.AddLog("clipboard: " + text);
            return Task.CompletedTask;
        }
    }
}
