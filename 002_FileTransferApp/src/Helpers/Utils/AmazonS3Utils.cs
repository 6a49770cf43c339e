/*
 * Uploads a job's files to an S3 bucket and downloads the objects in a job folder back to the
 * device. A 10-second timer keeps refilling a bounded pool of background transfer tasks. Upload
 * and receive share the same static state: the Tasks list, ProgressDictionary, the byte totals,
 * the _done and _Halt flags and one lazily created S3 client. UploadJob and ReceiveJob reset that
 * state before starting their timer. A WorkerTask's Done is false while running, true when
 * finished and null when failed; failed entries are dropped on the next tick so their file is
 * picked up again.
 */
using System;
using System.Collections.Generic;
using Amazon.CognitoIdentity;
using Amazon.S3;
using Amazon.S3.Model;
using Amazon.S3.Transfer;
using CVData.Contracts.Models;
using Xamarin.Essentials;
using System.IO;
using File = System.IO.File;
using Microsoft.AppCenter.Crashes;
using FileTransferApp.DepService;
using System.Threading.Tasks;
using Xamarin.Forms;
using System.Linq;
using FileTransferApp.Models;
using FileTransferApp.Helpers.Extensions;
using FileTransferApp.ViewModels;
using Amazon.Runtime;

namespace FileTransferApp.Helpers.Utils
{
    public static class AmazonS3Utils
    {
        /// <summary>
        /// Set true when every transfer has finished, when receiving gives up, or on Halt; both
        /// timer callbacks return !_done, so the timer stops on the tick after it becomes true.
        /// </summary>
        private static bool _done;
        /// <summary>
        /// One entry per S3 key being transferred; a key with an entry is never started again until
        /// a failure sets Done to null and the entry is removed.
        /// </summary>
        private static List<WorkerTask> Tasks = new List<WorkerTask>();
        /// <summary>
        /// Keyed by the local file path that the SDK progress events report as FilePath: the device
        /// path for uploads and the local destination path for downloads. A key that does not match
        /// makes the progress handlers throw KeyNotFoundException.
        /// </summary>
        public static Dictionary<string, ProgressInfo> ProgressDictionary = new Dictionary<string, ProgressInfo>();
        /// <summary>
        /// Sum of the job files' sizes, where a file with no size counts as 0; TotalBytesProcessed
        /// is recomputed from ProgressDictionary on every progress event.
        /// </summary>
        public static long TotalBytesToProcess = 0;
        public static long TotalBytesProcessed = 0;
        

        /// <summary>
        /// Created on first use by TrySendFiles or Receive, then disposed and set back to null when
        /// a job completes or receiving times out, so the next job builds a fresh client.
        /// </summary>
        private static AmazonS3Client sharedS3Client = null;

        /// <summary>
        /// Set by ReceiveJob; downloaded file names are appended to it by plain string
        /// concatenation.
        /// </summary>
        private static string DestinationPath;
        /// <summary>
        /// Number of files the receive expects; TryReceive finishes once the count of done entries
        /// reaches it.
        /// </summary>
        public static int RemainingFiles;
        /// <summary>
        /// Set by Halt; the next tick of whichever timer is running clears it, sets _done and
        /// returns false to stop the timer.
        /// </summary>
        private static bool _Halt;
        /// <summary>
        /// Counts 10-second receive ticks in which the listed and received files together did not
        /// grow past lastCount. Once it passes 180 (about 1800 s), the receive is abandoned.
        /// </summary>
        static int noFileCounter = 0;
        /// <summary>
        /// Largest listing-plus-finished count seen so far in the current receive; reset to 0 by
        /// ReceiveJob.
        /// </summary>
        static int lastCount = 0;

        /// <summary>
        /// Builds new Cognito credentials from the identity pool in US West 2 on each call; every
        /// S3 client in this class is created with them.
        /// </summary>
        public static CognitoAWSCredentials Credentials()
        {
            return new CognitoAWSCredentials(Constants.AWSIdentityPoolID, Amazon.RegionEndpoint.USWest2);
        }

        /// <summary>
        /// Returns every object whose key starts with folder + "/", following truncated responses
        /// until the listing is complete; an empty folder gives an empty list.
        /// </summary>
        public static async Task<List<S3Object>> GetFilesListAsync(string folder)
        {
            using (var s3Client = new AmazonS3Client(Credentials(), Amazon.RegionEndpoint.USWest2))
            {
                var request = new ListObjectsRequest()
                {
                    Prefix = folder + "/",
                    BucketName = Constants.BucketName
                };

                var res = await s3Client.ListObjectsAsync(request);
                var objects = res.S3Objects;
                // A listing comes in pages of up to 1000 objects; the next page starts after the last key.
                while (res.IsTruncated)
                {
                    request.Marker = res.NextMarker ?? objects.Last().Key;
                    res = await s3Client.ListObjectsAsync(request);
                    objects.AddRange(res.S3Objects);
                }

                return objects;
            }
        }

        /// <summary>
        /// Aborts multipart uploads anywhere in the bucket that were started before the time seven
        /// days ago. S3 errors and other errors are reported to App Center and written to the
        /// console, not rethrown.
        /// </summary>
        public static async Task CancelJob()
        {
            try
            {
                using (var s3Client = new AmazonS3Client(Credentials(), Amazon.RegionEndpoint.USWest2))
                {
                    using (var transferUtility = new TransferUtility(s3Client))
                    {
                        await transferUtility.AbortMultipartUploadsAsync(Constants.BucketName, System.DateTime.Now.AddDays(-7));
                    }
                }
            }
            catch (AmazonS3Exception amazonS3Exception)
            {
                Crashes.TrackError(amazonS3Exception, Utilities.ErrorInfo());
                Console.WriteLine("Error encountered on server. Message:'{0}' when writing an object", amazonS3Exception.Message);
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex, Utilities.ErrorInfo());
                Console.WriteLine("Unknown encountered on server. Message:'{0}' when writing an object", ex.Message);
            }
        }

        /// <summary>
        /// Declared async void, so callers cannot await it or see its exceptions; everything is
        /// caught and reported as critical. It resets shared state, fills the progress table,
        /// starts uploads at once and then on each 10-second tick.
        /// </summary>
        public static async void UploadJob()
        {
            try
            {
                if (!Constants.TestMode)
                    await SecureStorage.SetAsync(Constants.SS.CurrentJobID.ToString(),"S" + StaticVM.CurrentJob.JobID.ToString());

                _done = false;
                _Halt = false;
                Tasks.Clear();
                ProgressDictionary.Clear();

                TotalBytesToProcess = 0;
                TotalBytesProcessed = 0;

                StaticVM.NoOfFilesUploaded = 0;


                Utilities.Log($"Starting job {StaticVM.CurrentJob.JobID} folder {StaticVM.CurrentJob.Folder}");
                // Add throws if two job files share a DeviceFullPath; the catch below then handles
                // it, and the timer is never started.
                StaticVM.CurrentJob.Files.Select(x => new ProgressInfo() { File = x, Size = x.Size.GetValueOrDefault(), Processed = 0 }).ToList().ForEach(x =>
                {
                    ProgressDictionary.Add(x.File.DeviceFullPath, x);
                    TotalBytesToProcess = TotalBytesToProcess + x.Size;
                });

                // Clearing Uploaded means NoOfFilesUploaded counts only files sent in this run.
                StaticVM.Files.ToList().ForEach(x => x.Uploaded = false);

                TrySendFiles();
                Utilities.Log("starting timer");
                // The callback runs on the UI thread, so the upload work is moved to Task.Run;
                // returning false from the callback stops the timer.
                Device.StartTimer(TimeSpan.FromSeconds(10), () =>
                {
                    Utilities.Log("timer tick");
                    if (_Halt)
                    {
                        Utilities.Log("Halting");
                        _Halt = false;
                        _done = true;
                        return false;
                    }

                    if (!_done)
                    {
                        Task.Run(async () =>
                        {
                            // Checked again because an upload may have completed the job between
                            // scheduling this work and running it.
                            if (!_done)
                                TrySendFiles();
                        });
                    }

                    Utilities.Log($"_done = {_done}");
                    return !_done;
                });
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex, Utilities.ErrorInfo().AddProp("Jobs", StaticVM.CurrentJob?.JobID.ToString() ?? "NULL").AddProp("Files", StaticVM.Files?.Count.ToString() ?? "NULL").AddProp("Critical", "Yes"));
            }

        }

        /// <summary>
        /// Removes failed entries so their files qualify again, then either finishes the job or
        /// starts new uploads in the free slots. For example, with 4 allowed and 6 entries of which
        /// 3 are done, 3 are active and 1 new upload starts.
        /// </summary>
        private static void TrySendFiles()
        {
            Tasks.Where(x => x.Done == null).ToList().ForEach(x =>
            {
                Tasks.Remove(x);
            });

            // Finished uploads, and the uploads still in flight.
            var finishedTasksNo = Tasks.Where(x => x.Done == true).Count();
            var activeTasksNo = Tasks.Count - finishedTasksNo;

            Utilities.Log($"Sending File Tasks={Tasks.Count} done={finishedTasksNo} StaticVM.CurrentJob.Files.Count={StaticVM.CurrentJob.Files.Count}");
            // Completion needs the done count to equal the job's file count exactly; the job is
            // then finished by disposing the shared client and sending UploadFinished with the
            // current job.
            if (finishedTasksNo == StaticVM.CurrentJob.Files.Count)
            {
                _done = true;
                if (sharedS3Client != null)
                {
                    sharedS3Client.Dispose();
                    sharedS3Client = null;
                }
                Utilities.Log("Done Uploading...");
                MessagingCenter.Send(StaticVM.CurrentJob, Constants.MSGS.UploadFinished.ToString());
                return;
            }

            var job = StaticVM.CurrentJob;
            // The server path that ShowRefNoVM gave the file; files sharing a name get different ones.
            string KeyOf(string path) => job.Files.First(f => f.DeviceFullPath == path).ServerFulldPath;



            if (sharedS3Client == null)
            {
                sharedS3Client = new AmazonS3Client(Credentials(), Amazon.RegionEndpoint.USWest2);            
            }

            // Files are taken in StaticVM.Files order, skipping any whose server key already has
            // an entry; a negative Take count selects nothing.
            var toProcess = StaticVM.Files.Where(x => !Tasks.Any(y => y.Key == KeyOf(x.File.Path)))
                .Take(Constants.MaxActiveTransferTasks - activeTasksNo)
                .Select(p =>
                {

                    // The lambda is an async Action, so this Task object completes at its first
                    // await; upload completion is recorded through Done instead of through the
                    // Task.
                    var task = new Task(async () =>
                    {
                        Utilities.Log($"task to send {p.File.Path} size {p.File.Size} starting");

                        try
                        {

                            using (var fileTransferUtility = new TransferUtility(sharedS3Client))
                            {
                                // Use TransferUtilityUploadRequest to configure options.S3CannedACL.
                                var req = new TransferUtilityUploadRequest
                                {
                                    FilePath = p.File.Path,
                                    Key = KeyOf(p.File.Path),
                                    BucketName = Constants.BucketName,
                                    CannedACL = S3CannedACL.Private
                                };
                                // The handler looks up ProgressDictionary by the uploaded file
                                // path, so p.File.Path must equal one of the job files'
                                // DeviceFullPath keys.
                                req.UploadProgressEvent += Req_UploadProgressEvent;

                                await fileTransferUtility.UploadAsync(req);
                                p.Uploaded = true;

                                Utilities.Log($"task to send {p.File.Path} size {p.File.Size} Finished successfully");
                                var t = Tasks.FirstOrDefault(x => x.Key == req.Key);
                                if (t != null)
                                    t.Done = true;

                                // Counts every file flagged Uploaded, not only the one that just
                                // finished.
                                StaticVM.NoOfFilesUploaded = StaticVM.Files.Where(x => x.Uploaded).Count();
                            }
                        }
                        catch (Exception ex)
                        {
                            Utilities.Log("Exception in task: " + ex.ToString());
                            // Setting Done to null makes the next TrySendFiles drop the entry, so
                            // this file gets a new upload.
                            var failedTask = Tasks.FirstOrDefault(x => x.Key == KeyOf(p.File.Path));
                            Utilities.Log("File " + Path.GetFileName(p.File.Path) + " failed need to requeue");
                            if (failedTask != null)
                                failedTask.Done = null;
                        }

                    });

                    Utilities.Log("starting " + p.File.Path);
                    task.Start();
                    return new WorkerTask()
                    {
                        worker = task,
                        Done = false,
                        Key = KeyOf(p.File.Path)
                    };

                }).ToList();


            Utilities.Log($"{toProcess.Count} tasks were added");
            Tasks.AddRange(toProcess);
        }

        /// <summary>
        /// Clears tasks and progress and zeroes the counters. _done makes ticks that are already
        /// queued skip their work, and _Halt makes the next tick stop the timer.
        /// </summary>
        internal static void Halt()
        {
            Tasks.Clear();
            _done = true;
            RemainingFiles = 0;

            ProgressDictionary.Clear();

            TotalBytesToProcess = 0;
            TotalBytesProcessed = 0;


            _Halt = true;

        }

        /// <summary>
        /// Records the bytes sent for one file, then sums every file's Processed value to get the
        /// overall total.
        /// </summary>
        private static void Req_UploadProgressEvent(object sender, Amazon.S3.Transfer.UploadProgressArgs e)
        {
            ProgressDictionary[e.FilePath].Processed = e.TransferredBytes;

            TotalBytesProcessed = ProgressDictionary.ToList().Sum(x => x.Value.Processed);

        }

        /// <summary>
        /// Resets shared state, fixes the destination folder, builds the progress table and starts
        /// the 10-second receive timer. It returns true once the timer is started and false if
        /// setup threw.
        /// </summary>
        public static bool ReceiveJob()
        {
            try
            {
                _done = false;
                _Halt = false;
                noFileCounter = 0;
                lastCount = 0;

                Tasks.Clear();
                ProgressDictionary.Clear();

                TotalBytesToProcess = 0;
                TotalBytesProcessed = 0;

                StaticVM.NoOfFilesReceived = 0;

                var fs = DependencyService.Get<IFileService>();
                // Files go to the documents folder. Every other type goes to the gallery path.
                DestinationPath = StaticVM.CurrentJob.FileType == (int)FileType.Files ? fs.GetDocumentPath() : fs.GetGalleryPath();

                Utilities.Log($"DestinationPath={DestinationPath}");

                // A file with no size counts as 0 bytes toward TotalBytesToProcess.
                var progressList = StaticVM.CurrentJob.Files.Select(x => new ProgressInfo() { File = x, Size = x.Size.GetValueOrDefault(), Processed = 0 }).ToList();
                progressList.ForEach(x =>
                {
                    // The progress key must match the path the download writes to. On iOS this is
                    // the app's local data folder. Elsewhere it is DestinationPath plus the server
                    // file name, with no separator added.
                    var filename = Device.RuntimePlatform == "iOS" ? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), x.File.ServerFulldPath.GetLastPathItem()) : DestinationPath + x.File.ServerFulldPath.GetLastPathItem();
                    // Keys use only the last path item, so two server files with the same name
                    // make Add throw; ReceiveJob then returns false.
                    ProgressDictionary.Add(filename, x);
                    TotalBytesToProcess = TotalBytesToProcess + x.Size;
                });


                RemainingFiles = StaticVM.CurrentJob.Files.Count;


                Utilities.Log($"Start Receive {RemainingFiles} Files");

                Device.StartTimer(TimeSpan.FromSeconds(10), () =>
                {
                    if (_Halt)
                    {
                        _Halt = false;
                        _done = true;
                        return false;
                    }

                    if (!_done)
                    {
                        // TryReceive runs off the UI thread; ReceiveFinished is sent after any
                        // tick that leaves _done set, and a timeout also counts as done.
                        Task.Run(async () =>
                        {
                            await TryReceive();

                            if (_done)
                            {
                                MessagingCenter.Send(StaticVM.CurrentJob, Constants.MSGS.ReceiveFinished.ToString());
                            }

                        });
                    }

                    return !_done;

                });

                return true;



            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex, Utilities.ErrorInfo().AddProp("Jobs", StaticVM.CurrentJob?.JobID.ToString() ?? "NULL").AddProp("Critical", "Yes"));
                return false;
            }

        }





        /// <summary>
        /// Lists the job folder, tracks stalled ticks for the timeout, and marks files that are
        /// already present as done in optimized mode. It then either finishes or starts downloads
        /// in the free slots. Errors are only logged, so the next tick retries.
        /// </summary>
        private static async Task TryReceive()
        {
            try
            {
                // The counts are taken before failed entries are removed, so a failed entry still
                // uses a slot this tick. For example, with 4 entries of which 1 is done and 1
                // failed, 3 count as active and only 1 new download starts when 4 are allowed.
                var finishedTasksNo = Tasks.Where(x => x.Done == true).Count();
                var activeTasksNo = Tasks.Count - finishedTasksNo;

                //remove failed previous tasks
                Tasks.Where(x => x.Done == null).ToList().ForEach(x =>
                {
                    Tasks.Remove(x);
                });

                //get all obejects under the job folder
                var response = await GetFilesListAsync(StaticVM.CurrentJob.Folder);

                // The counter is reset only when the listing grows, while the sender still uploads,
                // or another download has finished. A tick with neither counts toward the timeout.
                var count = response.Count + Tasks.Count(x => x.Done == true);
                if (count <= lastCount)
                {
                    noFileCounter++;
                    if (noFileCounter > 180)
                    {
                        _done = true;
                        if (sharedS3Client != null)
                        {
                            sharedS3Client.Dispose();
                            sharedS3Client = null;
                        }
                        Utilities.Log("Abort Receive! exceeded 1 hour");
                        return;
                    }
                }
                else
                {
                    noFileCounter = 0;
                    lastCount = count;
                }

                // In optimized mode a file already on the phone is not received again and counts as done.
                if (Constants.OptimizedMode)
                    response.Where(x => !Tasks.Any(y => y.Key == x.Key) && File.Exists(DestinationPath + x.Key.GetLastPathItem())).ToList()
                        .ForEach(x => Tasks.Add(new WorkerTask() { Done = true, Key = x.Key }));

                //get list of objects to be processed according to a couple of rules
                var newTasks = response.Where(x => !Tasks.Any(y => y.Key == x.Key))
                    .Take(Constants.MaxActiveTransferTasks - activeTasksNo).ToList();

                Utilities.Log($"Try Receive response={response.Count} newTasks={newTasks.Count}");

                // Checked before starting new downloads; >= also covers done entries for listed
                // objects beyond the expected file count.
                if (Tasks.Where(x => x.Done == true).Count() >= RemainingFiles)
                {
                    _done = true;
                    if (sharedS3Client != null)
                    {
                        sharedS3Client.Dispose();
                        sharedS3Client = null;
                    }
                    Utilities.Log("Done Receive");
                    return;
                }

                Utilities.Log("Receiving new files");
                // Each entry is added as soon as its task starts, so a later tick in the same run
                // does not start a second download of the same key.
                newTasks.ForEach(x =>
                {
                    var task = new Task(async () =>
                    {
                        await Receive(x);

                    });
                    task.Start();
                    Tasks.Add(new WorkerTask() { Done = false, Key = x.Key, worker = task });

                });

            }
            catch (Exception ex)
            {
                Utilities.Log(ex.ToString());
            }


        }



        /// <summary>
        /// Downloads one object and saves it locally. On iOS the object goes to a temporary file in
        /// local app data, is passed as a stream to SavePhotoStream with the job's file type, and
        /// the temporary file is then deleted. Elsewhere it is written to DestinationPath, and
        /// photos and videos are also handed to the file service. Success sets the entry's Done to
        /// true; failure sets it to null.
        /// </summary>
        private static async Task Receive(S3Object obj)
        {
            var name = "";
            try
            {
                var getObjectRequest = new GetObjectRequest
                {
                    BucketName = Constants.BucketName,
                    Key = obj.Key
                };
                Utilities.Log("Receiving " + obj.Key);

                if (sharedS3Client == null)
                {
                    sharedS3Client = new AmazonS3Client(Credentials(), Amazon.RegionEndpoint.USWest2);
                }
                using (var response = await sharedS3Client.GetObjectAsync(getObjectRequest))
                {

                    // The SDK reports the path being written as FilePath, which is the key
                    // ReceiveJob built for this file.
                    response.WriteObjectProgressEvent += Response_WriteObjectProgressEvent;
                    name = response.Key.GetLastPathItem();

                    var fs = DependencyService.Get<IFileService>();
                    // Any earlier copy at this path is removed before the new download is written.
                    if (File.Exists(DestinationPath + name))
                    {
                        Utilities.Log("Deleting old " + DestinationPath + name);
                        File.Delete(DestinationPath + name);
                    }

                    Utilities.Log("Creating file " + DestinationPath + name);
                    if (Device.RuntimePlatform == "iOS")
                    {
                        var filename = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), name);
                        await response.WriteResponseStreamToFileAsync(filename, false, System.Threading.CancellationToken.None);
                        using (var f = new FileStream(filename, FileMode.Open))
                        {
                            fs.SavePhotoStream(f, (FileType)StaticVM.CurrentJob.FileType, name);
                            f.Close();
                        }
                        File.Delete(filename);

                    }
                    else
                    {
                        await response.WriteResponseStreamToFileAsync($"{DestinationPath}{name}", false, System.Threading.CancellationToken.None);
                        Utilities.Log("WriteResponseStreamToFileAsync complete " + DestinationPath + name);

                        switch ((FileType)StaticVM.CurrentJob.FileType)
                        {
                            case FileType.Photos:
                                fs.SavePhoto($"{DestinationPath}{name}", name);
                                break;

                            case FileType.Videos:
                                fs.SaveVideo($"{DestinationPath}{name}", name);
                                break;

                            // Plain files stay where they were written in DestinationPath.
                            case FileType.Files:
                                break;

                        }
                        Utilities.Log("SavePhoto complete " + DestinationPath + name);
                    }

                    //mark task as completed
                    var task = Tasks.FirstOrDefault(x => x.Key == obj.Key);
                    Utilities.Log("File " + name + " was downloaded and saved");
                    if (task != null)
                        task.Done = true;

                    // Counts every done entry, including files skipped in optimized mode.
                    StaticVM.NoOfFilesReceived = Tasks.Where(x => x.Done == true).Count();


                }
            }
            catch (Exception ex)
            {
                //sometime take longer to get completed response from AWS, this will allow parent functio to send a new request
                Utilities.Log(ex.ToString());
                Utilities.Log("Error receiving!!!! \r\n" + ex.ToString());
                var task = Tasks.FirstOrDefault(x => x.Key == obj.Key);
                Utilities.Log("File " + name + " failed need to requeue");
                // Setting Done to null makes the next TryReceive remove the entry and download the
                // object again.
                if (task != null)
                    task.Done = null;
            }
            _done = false;

        }


        /// <summary>
        /// Same bookkeeping as the upload handler, keyed by the local path being written.
        /// </summary>
        private static void Response_WriteObjectProgressEvent(object sender, Amazon.S3.Model.WriteObjectProgressArgs e)
        {

            ProgressDictionary[e.FilePath].Processed = e.TransferredBytes;
            TotalBytesProcessed = ProgressDictionary.ToList().Sum(x => x.Value.Processed);

        }

    }
}
