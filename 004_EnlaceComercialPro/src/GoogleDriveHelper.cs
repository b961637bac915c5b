/*
 * Copies one local backup file into a named Drive folder and then prunes older backups of the same
 * database in that folder. UploadFileAsync opens a single HttpClient and passes it, with one
 * access token, through the other steps in order: token exchange, folder lookup or creation, a
 * two-request resumable upload, then cleanup. Cleanup lists the folder page by page, keeps the
 * newest matching files and deletes the rest one by one. TestConnectionAsync runs only the first
 * two steps. Every failed HTTP call throws an exception carrying the status code and at most 350
 * characters of the response body.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;

/// <summary>
/// Upload + cleanup helpers for Google Drive via OAuth refresh token.
/// </summary>
static class GoogleDriveHelper
{
    private const string TokenUrl = "https://oauth2.googleapis.com/token";
    private const string DriveApiBase = "https://www.googleapis.com/drive/v3";
    private const string UploadApiBase = "https://www.googleapis.com/upload/drive/v3/files";

    /// <summary>
    /// Uploads a file to Google Drive using the users OAuth refresh token.
    /// Returns the uploaded file id, the folder id, the file size and the number of old files deleted.
    /// </summary>
    public static async Task<GoogleDriveUploadResult> UploadFileAsync(
        string clientId,
        string clientSecret,
        string refreshToken,
        string folderName,
        string localPath,
        string remoteName,
        int retention,
        string baseDatos)
    {
        // One client serves every request of this call and is disposed at the end; the 30-minute
        // timeout has to cover the whole file transfer.
        using var http = new HttpClient { Timeout = TimeSpan.FromMinutes(30) };

        // The order is fixed: the token authorizes every later request, and the folder id becomes
        // the upload's parent and the folder that cleanup lists.
        var accessToken = await GetAccessTokenAsync(http, clientId, clientSecret, refreshToken);
        var folderId = await GetOrCreateFolderAsync(http, accessToken, folderName);
        var fileId = await UploadFileToFolderAsync(http, accessToken, folderId, localPath, remoteName);

        int deleted = 0;
        try
        {
            // Cleanup runs after the upload, so the new file is one of the files counted as kept.
            // Any exception here is swallowed and leaves the count at 0, so the upload result is
            // still returned.
            deleted = await CleanupOldFilesAsync(http, accessToken, folderId, baseDatos, retention);
        }
        catch
        {
            // Cleanup failure shouldn't fail the whole backup
        }

        // The reported size comes from the local file, not from the server's reply.
        var localSize = new FileInfo(localPath).Length;
        return new GoogleDriveUploadResult
        {
            FileId = fileId,
            FolderId = folderId,
            Size = localSize,
            DeletedOldFiles = deleted
        };
    }

    /// <summary>
    /// Test credentials by exchanging refresh token for an access token.
    /// Returns the id of the target folder.
    /// </summary>
    public static async Task<string> TestConnectionAsync(
        string clientId,
        string clientSecret,
        string refreshToken,
        string folderName)
    {
        // The folder step can create the folder when it is missing, so a connection test may leave
        // a new empty folder behind.
        using var http = new HttpClient { Timeout = TimeSpan.FromSeconds(30) };

        var accessToken = await GetAccessTokenAsync(http, clientId, clientSecret, refreshToken);
        return await GetOrCreateFolderAsync(http, accessToken, folderName);
    }

    // ---------------------------------------------------------------
    // OAuth token exchange
    // ---------------------------------------------------------------
    public static async Task<string> GetAccessTokenAsync(HttpClient http, string clientId, string clientSecret, string refreshToken)
    {
        // The fourth entry uses the third entry's key string as its value.
        var form = new Dictionary<string, string>
        {
            { StringTable.Get(9246), clientId },
            { StringTable.Get(9247), clientSecret },
            { StringTable.Get(9248), refreshToken },
            { StringTable.Get(9249), StringTable.Get(9248) }
        };

        using var content = new FormUrlEncodedContent(form);
        using var response = await http.PostAsync(TokenUrl, content);
        var json = await response.Content.ReadAsStringAsync();

        if (!response.IsSuccessStatusCode)
            throw new Exception($"{StringTable.Get(9251)}{(int)response.StatusCode}{StringTable.Get(9252)}{Truncate(json, 350)}");

        using var doc = JsonDocument.Parse(json);
        // A success response that lacks the expected property, or holds null in it, throws a
        // separate exception for each case.
        if (!doc.RootElement.TryGetProperty(StringTable.Get(9253), out var tokenEl))
            throw new Exception(StringTable.Get(9254));

        return tokenEl.GetString() ?? throw new Exception(StringTable.Get(9255));
    }

    // ---------------------------------------------------------------
    // Folder: find or create by name at un root
    // ---------------------------------------------------------------
    public static async Task<string> GetOrCreateFolderAsync(HttpClient http, string accessToken, string folderName)
    {
        // A null name is treated as empty. Every occurrence of one sequence is removed and another
        // is replaced before trimming, and a blank result falls back to a default name.
        var normalized = (folderName ?? "").Replace(StringTable.Get(9234), "").Replace(StringTable.Get(8495), StringTable.Get(9235)).Trim();
        if (string.IsNullOrWhiteSpace(normalized))
            normalized = StringTable.Get(9236);

        var q = string.Concat(StringTable.Get(9237), normalized, StringTable.Get(9238));
        // The whole query is escaped once and placed between two URL fragments.
        var url = string.Concat(StringTable.Get(9239), Uri.EscapeDataString(q), StringTable.Get(9240));

        using (var req = new HttpRequestMessage(HttpMethod.Get, url))
        {
            req.Headers.Authorization = new AuthenticationHeaderValue(StringTable.Get(9233), accessToken);
            using var resp = await http.SendAsync(req);
            var body = await resp.Content.ReadAsStringAsync();
            if (!resp.IsSuccessStatusCode)
                throw new Exception($"{StringTable.Get(9241)}{(int)resp.StatusCode}{StringTable.Get(8824)}{Truncate(body, 350)}");

            using var doc = JsonDocument.Parse(body);
            var root = doc.RootElement;
            // Only the first match is used, so when several folders share the name, whichever the
            // listing returns first wins. An empty or absent array falls through to creation.
            if (root.TryGetProperty(StringTable.Get(9242), out var files) && files.GetArrayLength() > 0)
            {
                var first = files[0];
                return first.GetProperty(StringTable.Get(3893)).GetString() ?? "";
            }
        }

        // Create folder
        var createBody = JsonSerializer.Serialize(new
        {
            name = normalized.Replace(StringTable.Get(9235), StringTable.Get(8495)),
            mimeType = StringTable.Get(9243)
        });

        // The name sent here reverses the replacement made during normalization, so the folder is
        // created with the unescaped text.
        using (var createReq = new HttpRequestMessage(HttpMethod.Post, StringTable.Get(9244)))
        {
            createReq.Headers.Authorization = new AuthenticationHeaderValue(StringTable.Get(9233), accessToken);
            createReq.Content = new StringContent(createBody, Encoding.UTF8, StringTable.Get(8505));

            using var createResp = await http.SendAsync(createReq);
            var createTxt = await createResp.Content.ReadAsStringAsync();
            if (!createResp.IsSuccessStatusCode)
                throw new Exception($"{StringTable.Get(9245)}{(int)createResp.StatusCode}{StringTable.Get(8824)}{Truncate(createTxt, 350)}");

            using var createDoc = JsonDocument.Parse(createTxt);
            // GetProperty throws if the reply has no id property; a null id becomes an empty
            // string.
            return createDoc.RootElement.GetProperty(StringTable.Get(3893)).GetString() ?? "";
        }
    }

    // ---------------------------------------------------------------
    // File upload (resumable session) into a folder
    // ---------------------------------------------------------------
    public static async Task<string> UploadFileToFolderAsync(HttpClient http, string accessToken, string folderId, string localPath, string remoteName)
    {
        var metadata = JsonSerializer.Serialize(new
        {
            name = remoteName,
            parents = new[] { folderId }
        });

        Uri? location;
        // The first request carries only the metadata and opens an upload session. The response's
        // Location header is the address that receives the file bytes in the second request.
        using (var sessionReq = new HttpRequestMessage(HttpMethod.Post, StringTable.Get(9263)))
        {
            sessionReq.Headers.Authorization = new AuthenticationHeaderValue(StringTable.Get(9233), accessToken);
            sessionReq.Headers.TryAddWithoutValidation(StringTable.Get(9264), StringTable.Get(9265));
            sessionReq.Content = new StringContent(metadata, Encoding.UTF8, StringTable.Get(8505));

            using var sessionResp = await http.SendAsync(sessionReq);
            if (!sessionResp.IsSuccessStatusCode)
            {
                var sessionBody = await sessionResp.Content.ReadAsStringAsync();
                throw new Exception($"{StringTable.Get(9266)}{(int)sessionResp.StatusCode}{StringTable.Get(8824)}{Truncate(sessionBody, 350)}");
            }

            location = sessionResp.Headers.Location;
        }

        // A success response without a Location header cannot continue, so it throws.
        if (location == null) throw new Exception(StringTable.Get(9267));

        // FileShare.Read lets other readers open the file during the upload. The declared length
        // is the stream's length at this moment.
        using var fileStream = new FileStream(localPath, FileMode.Open, FileAccess.Read, FileShare.Read);
        using var request = new HttpRequestMessage(HttpMethod.Put, location);
        request.Content = new StreamContent(fileStream);
        request.Content.Headers.ContentType = new MediaTypeHeaderValue(StringTable.Get(9265));
        request.Content.Headers.ContentLength = fileStream.Length;

        // The call returns once headers arrive, and the body is read on the next line.
        using var resp = await http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead);
        var body = await resp.Content.ReadAsStringAsync();
        if (!resp.IsSuccessStatusCode)
            throw new Exception($"{StringTable.Get(9268)}{(int)resp.StatusCode}{StringTable.Get(8824)}{Truncate(body, 350)}");

        using var doc = JsonDocument.Parse(body);
        // A reply without an id yields an empty string rather than an exception.
        return doc.RootElement.TryGetProperty(StringTable.Get(3893), out var idEl) ? (idEl.GetString() ?? "") : "";
    }

    // ---------------------------------------------------------------
    // File cleanup: keep last N, delete older
    // ---------------------------------------------------------------
    private static async Task<int> CleanupOldFilesAsync(HttpClient http, string accessToken, string folderId, string baseDatos, int retention)
    {
        // The database name is regex-escaped, so characters such as dots in it match literally
        // between the two pattern fragments.
        var rx = new System.Text.RegularExpressions.Regex(
            string.Concat(StringTable.Get(8974), System.Text.RegularExpressions.Regex.Escape(baseDatos), StringTable.Get(9230)),
            System.Text.RegularExpressions.RegexOptions.Compiled);

        // A retention below 1 becomes 4.
        if (retention < 1) retention = 4;

        var allFiles = await ListFolderFilesAsync(http, accessToken, folderId);
        // Files are sorted newest first by ordinal comparison of the timestamp strings, which
        // gives time order only when those strings share one fixed-width format.
        var sorted = allFiles
            .Where(f => rx.IsMatch(f.Name))
            .OrderByDescending(f => f.Timestamp, StringComparer.Ordinal)
            .ToList();

        int deleted = 0;
        // Example: with retention 4 and six matching files, the first four are kept and the last
        // two are deleted. With four or fewer matches, nothing is deleted.
        if (sorted.Count <= retention) return 0;

        foreach (var f in sorted.Skip(retention))
        {
            // Each deletion stands alone. One that throws is not counted, and the loop moves on to
            // the next file.
            try { await DeleteFileAsync(http, accessToken, f.Id); deleted++; }
            catch { /* best effort */ }
        }

        return deleted;
    }

    /// <summary>
    /// One listing entry. A missing name or timestamp stays empty, so a file with no name never
    /// matches the cleanup pattern.
    /// </summary>
    public sealed class DriveRemoteFile
    {
        public string Id = "";
        public string Name = "";
        public string Timestamp = "";
    }

    /// <summary>
    /// The values UploadFileAsync returns. DeletedOldFiles stays 0 when cleanup threw or found
    /// nothing to remove.
    /// </summary>
    public sealed class GoogleDriveUploadResult
    {
        public long Size;
        public int DeletedOldFiles;
        public string FileId = "";
        public string FolderId = "";
    }

    // ---------------------------------------------------------------
    // Drive helpers
    // ---------------------------------------------------------------
    public static async Task<List<DriveRemoteFile>> ListFolderFilesAsync(HttpClient http, string accessToken, string folderId)
    {
        // The folder id goes through the same removal and replacement as folder names before it is
        // placed between two query fragments.
        var escaped = (folderId ?? "").Replace(StringTable.Get(9234), "").Replace(StringTable.Get(8495), StringTable.Get(9235));
        var q = string.Concat(StringTable.Get(8495), escaped, StringTable.Get(9256));
        var result = new List<DriveRemoteFile>();

        string? pageToken = null;
        // At most 50 pages are read, and the loop stops earlier once a response carries no
        // continuation token.
        for (int i = 0; i < 50; i++) // safety cap
        {
            var url = string.Concat(
                StringTable.Get(9239),
                Uri.EscapeDataString(q),
                StringTable.Get(9257),
                pageToken != null ? string.Concat(StringTable.Get(9258), Uri.EscapeDataString(pageToken)) : "");

            using var req = new HttpRequestMessage(HttpMethod.Get, url);
            req.Headers.Authorization = new AuthenticationHeaderValue(StringTable.Get(9233), accessToken);

            using var resp = await http.SendAsync(req);
            var body = await resp.Content.ReadAsStringAsync();
            if (!resp.IsSuccessStatusCode)
                throw new Exception($"{StringTable.Get(9259)}{(int)resp.StatusCode}{StringTable.Get(8824)}{Truncate(body, 350)}");

            using var doc = JsonDocument.Parse(body);
            var root = doc.RootElement;
            if (root.TryGetProperty(StringTable.Get(9242), out var files))
            {
                foreach (var f in files.EnumerateArray())
                {
                    result.Add(new DriveRemoteFile
                    {
                        Id = f.GetProperty(StringTable.Get(3893)).GetString() ?? "",
                        Name = f.TryGetProperty(StringTable.Get(9260), out var n) ? (n.GetString() ?? "") : "",
                        Timestamp = f.TryGetProperty(StringTable.Get(9261), out var ct) ? (ct.GetString() ?? "") : ""
                    });
                }
            }

            // A missing, null or blank token ends paging; otherwise it is escaped and appended to
            // the next page's URL.
            pageToken = root.TryGetProperty(StringTable.Get(9262), out var npt) ? npt.GetString() : null;
            if (string.IsNullOrWhiteSpace(pageToken)) break;
        }

        return result;
    }

    public static async Task DeleteFileAsync(HttpClient http, string accessToken, string fileId)
    {
        // The delete URL places the file id between two fragments and uses the same authorization
        // scheme as the other requests.
        using var req = new HttpRequestMessage(HttpMethod.Delete, string.Concat(StringTable.Get(9231), fileId, StringTable.Get(9232)));
        req.Headers.Authorization = new AuthenticationHeaderValue(StringTable.Get(9233), accessToken);
        using var resp = await http.SendAsync(req);
    }

    // ---------------------------------------------------------------
    // Utils
    // ---------------------------------------------------------------
    private static string Truncate(string s, int n)
    {
        // A null or whitespace body becomes an empty string, and a longer one is cut to n
        // characters. For example, a 500-character body with n of 350 keeps its first 350
        // characters.
        if (string.IsNullOrWhiteSpace(s)) return "";
        return s.Length <= n ? s : s.Substring(0, n);
    }
}
