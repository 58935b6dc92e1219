/*
 * Replaces a stored document's content with a file the caller supplies. ReplaceDocument shows the
 * busy cursor, overwrites the document's local copy with the new file, then uploads a separate
 * temporary copy through the API client. The busy cursor is ended even when a step throws.
 * FileObject supplies both the local-copy path and the temporary path.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;

namespace Nortavex.CPortalIntegration.DocumentManagement.Services
{
    public class ReplaceDocumentService
    {
        private readonly Portal portal;
        private readonly OpenApiClient client;

        public ReplaceDocumentService(Portal portal, OpenApiClient client)
        {
            this.portal = portal;
            this.client = client;
        }

        public async Task ReplaceDocument( string fileName, long documentId, FileObject fileObject, CancellationToken cancellationToken )
        {
            try
            {
                portal.Application.Hourglass();

                // The local copy is replaced before the upload, so it already holds the new
                // content even if the upload then fails.
                ResetLocalCopy( fileName, fileObject );

                await Upload( fileName, documentId, fileObject, cancellationToken ).ConfigureAwait( false );
            }
            finally
            {
                portal.Application.EndHourglass();
            }
        }

        /// <summary>
        /// Overwrites the local copy with the new file. If the existing copy is read-only, the flag
        /// is cleared for the copy, and the original attributes are put back afterwards even when
        /// the copy throws.
        /// </summary>
        private void ResetLocalCopy( string fileName, FileObject fileObject )
        {
            var localCopyFileName = fileObject.GetLocalCopyFullPath();

            FileTools.AssertPathExists( localCopyFileName, true );

            if( File.Exists( localCopyFileName ) )
            {
                var fileInfo = new FileInfo( localCopyFileName );

                // The attributes are captured before ReadOnly is cleared, so a copy that was
                // read-only is read-only again after it is overwritten.
                var attr = fileInfo.Attributes;

                try
                {
                    if( ( fileInfo.Attributes & FileAttributes.ReadOnly ) != 0 )
                    {
                        fileInfo.Attributes &= ~FileAttributes.ReadOnly;
                    }
                    File.Copy( fileName, localCopyFileName, true );
                }
                finally
                {
                    fileInfo.Attributes = attr;
                }
            }
            else
            {
                // With no existing copy there are no attributes to keep, so the file is copied
                // straight in.
                File.Copy( fileName, localCopyFileName, true );
            }
        }

        /// <summary>
        /// Uploads a temporary copy rather than the caller's file, then removes the temporary file
        /// whether or not the upload succeeds.
        /// </summary>
        private async Task Upload( string fileName, long documentId, FileObject fileObject, CancellationToken cancellationToken )
        {
            var localCopy = fileObject.GetLocalTempFileName();

            FileTools.AssertPathExists( localCopy, true );

            try
            {
                // No overwrite is requested, so an existing file at the temporary path makes this
                // throw and the upload is skipped. The finally block still tries to delete that
                // file.
                File.Copy( fileName, localCopy );

                using( var stream = File.OpenRead( localCopy ) )
                {
                    // The id is narrowed to int for the API. The stream is disposed here, before
                    // the finally block deletes the file it holds open.
                    await client.ApiV1PrimeDocumentReplaceContentAsync( (int)documentId, new FileParameter( stream ), cancellationToken ).ConfigureAwait( false );
                }
            }
            finally
            {
                try
                {
                    // The attributes are reset to Normal because File.Delete throws on a read-only
                    // file. Cleanup failures are swallowed so they cannot replace an exception
                    // thrown by the upload.
                    File.SetAttributes( localCopy, FileAttributes.Normal );
                    File.Delete( localCopy );
                }
                catch
                {
                    // ignored
                }
            }
        }
    }
}
