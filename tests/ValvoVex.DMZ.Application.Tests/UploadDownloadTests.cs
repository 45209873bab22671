using System.IO;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Files;
using ValvoVex.DMZ.Application.Files.Scanning;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.Application.Packages;
using ValvoVex.DMZ.Application.TransferStatus.Service;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using Xunit;

namespace ValvoVex.DMZ.Application.Tests
{
    public class UploadDownloadTests
    {
        private static FolderUploadFileHandler Uploader(Server s)
        {
            var globs = s.Globs;
            var details = new GetFileDetailsHandler(s.Engine.fileEngine, s.Engine, globs.objUser);
            return new FolderUploadFileHandler(globs, globs.objUser, new SILLargeXfer(ref globs), globs.objI11N, details,
                new FileScannerCollectionFactory(s.Engine, globs.objUser, globs.objUtility), new NullActiveTransfersUpdateService(),
                globs.FileSystemFactory, new FileLogger("ApplicationTests"), new GetAttachmentDetailsHandler(s.Engine.fileEngine, s.Engine, globs.objUser, globs.objI11N));
        }

        private static FileDownloadHandler Downloader(Server s)
        {
            var globs = s.Globs;
            return new FileDownloadHandler(globs, globs.objUser, new SILLargeXfer(ref globs), s.Engine.fileEngine, s.Engine,
                new NullActiveTransfersUpdateService(), globs.FileSystemFactory, new FileLogger("ApplicationTests"));
        }

        [Fact]
        public void Upload_ThenDownload_GivesTheSameBytes_AndDownloadIsCounted()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Inbound");
            var upload = Uploader(s);
            upload.GetUploadStream(new FolderRequest { Id = ws }, "comments", null).Write(Encoding.UTF8.GetBytes("first drop"), 0, 10);
            byte[] content = Encoding.UTF8.GetBytes("hello, file store");
            var stream = upload.GetUploadStream(new FolderRequest { Id = ws }, "file", "hello.txt");
            stream.Write(content, 0, content.Length);
            stream.Dispose();
            var uploaded = upload.GetResult();
            Assert.True(uploaded.IsSuccessful, uploaded.Error?.Description);
            Assert.Equal("hello.txt", uploaded.File.Name);
            Assert.Equal(content.Length, uploaded.File.Size);
            Assert.Equal("first drop", uploaded.File.UploadComment);

            var downloader = Downloader(s);
            var download = downloader.Handle(new FileDownloadRequest(uploaded.File.Id));
            Assert.True(download.IsSuccessful, download.Error?.Description);
            var read = new MemoryStream();
            download.FileStream.CopyTo(read);
            download.FileStream.Dispose();
            Assert.Equal(string.Empty, downloader.LogResult(null));
            Assert.Equal(content, read.ToArray());
            Assert.Equal(1, new GetFileDetailsHandler(s.Engine.fileEngine, s.Engine, s.Globs.objUser).Handle(new FileRequest(uploaded.File.Id)).File.DownloadCount);
        }

        [Fact]
        public void Upload_WithoutWriteRight_IsRefused()
        {
            var s = new Server();
            int ws = s.AddWorkspace("ReadOnly");
            Assert.True(s.Engine.folderEngine.FolderUserAdd(ws.ToString(), s.UserId, (1 << 22) | (1 << 20),
                Contracts.Folders.Acls.OverrideBehaviourType.AddToInherited, false, false, false, false, null, "", 0));
            s.As(s.UserId);
            var upload = Uploader(s);
            var stream = upload.GetUploadStream(new FolderRequest { Id = ws }, "file", "x.txt");
            Assert.Same(Stream.Null, stream);
            Assert.False(upload.GetResult().IsSuccessful);
        }
    }
}
