/*
 * Builds a semicolon-separated mail-merge data file called _docinfo.dat in the folder of a Word
 * document, and attaches it to or detaches it from that document's mail merge. The data comes from
 * one of two sources. When the portal connection is configured, a CSV is downloaded. Otherwise the
 * business item is opened and the first row of its document table becomes a header line and a
 * value line. The refresh path writes the file, opens the document, links the file so merge fields
 * update, resets the merge type and closes the document. Several public methods log exceptions to
 * the portal trace instead of throwing them.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Tools.OfficeIntegration;
using OblaTec.BW2Browser.Tools.OfficeIntegration.Word;
using System.Threading.Tasks;
using System.Threading;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Documents
{
  public class SerialLetterDocumentService : ISerialLetterDocumentService
  {

    /// <summary>
    /// The leading backslash is needed because this is appended straight to FileInfo.DirectoryName,
    /// so a document in C:\Temp yields C:\Temp\_docinfo.dat. Every document in the same folder
    /// therefore shares one data file.
    /// </summary>
    private const string SerialLetterName = @"\_docinfo.dat";

    /// <summary>
    /// These integers are assigned through late binding to MailMerge.MainDocumentType (link and
    /// unlink) and to ViewMailMergeFieldCodes (link).
    /// </summary>
    private const int WdFormLetters = 0;
    private const int WdNotAMergeDocument = -1;
    private const int WdToggle = 9999998;

    private readonly OblaTec.BW2Browser.Portal portal;

    /// <summary>
    /// Resolved once per instance; its IsConfigured flag decides between the download path and the
    /// local business-item path in both the read and the create methods.
    /// </summary>
    private readonly Nortavex.CPortalIntegration.ICPortalConnection cPortalConnection = ContainerFactory.GetItem<CPortalIntegration.ICPortalConnection>();

    public SerialLetterDocumentService(OblaTec.BW2Browser.Portal portal)
    {
      this.portal = portal;
    }

    /// <summary>
    /// The local path opens the item read-only and reads two properties: its Word automation
    /// configuration XML and its language dimension id. The finally block closes the item even if
    /// building throws. That path returns null when building fails, because the helper swallows the
    /// error.
    /// </summary>
    public async Task<string> GetCreatedDocumentInfosAsync(long documentId, string fileName)
    {
      if (cPortalConnection.IsConfigured)
      {
        return await GetCreatedDocumentInfosAsync((int)documentId).ConfigureAwait(false);
      }
      else
      {
        BusinessItem businessItem = null;
        try
        {
          businessItem = portal.OpenItem( documentId, BusinessItem.OpenStyle.OpenReadOnly );

          return GetCreatedDocumentInfoViaBusinessItem( businessItem,
                                                  businessItem.Properties[ "Document_WordAutomationConfigurationXML" ].ValueAsString,
                                                  fileName,
                                                  businessItem.Properties[ "Document_Language_Dimension_ID" ].ValueAsInt64 );
        }
        finally
        {
          BusinessItem.CloseItemIfOpen( businessItem );
        }
      }
    }

    /// <summary>
    /// Copies the whole response into memory in 0x20000-byte (131072) chunks, then decodes the full
    /// buffer as UTF-8 text.
    /// </summary>
    private async Task<string> GetCreatedDocumentInfosAsync(int documentId)
    {
      using (var fileResponse = await cPortalConnection.Client.ApiV1PrimeDocumentDownloadDocumentCsvDataSourceAsync(documentId).ConfigureAwait(false))
      {
        var buffer = new byte[0x20000];

        using (var stream = new MemoryStream())
        {
          int transferredBytes;
          while ((transferredBytes = fileResponse.Stream.Read(buffer, 0, buffer.Length)) > 0)
          {
            stream.Write(buffer, 0, transferredBytes);
          }

          // Rewinds after writing; without this the reader would start at the end and return an
          // empty string.
          stream.Position = 0;

          using (StreamReader reader = new StreamReader(stream, Encoding.UTF8))
          {
            return await reader.ReadToEndAsync();
          }
        }
      }
    }

    /// <summary>
    /// FillDocumentInfos fills documentInfo's table from the XML and language id. GetDocumentInfo
    /// then reads row 0 of that table. Any exception, including one from copying a picture, is
    /// logged with the item and turned into a null result.
    /// </summary>
    private string GetCreatedDocumentInfoViaBusinessItem(BusinessItem businessItem, string configurationXML, string fileName, long extractionLanguageId = 0)
    {
      try
      {
        var documentInfo = new OblaTec.BusinessSuite.BusinessSuiteBase.DocumentInfo();
        documentInfo.Edit = true;
        documentInfo.BItem = businessItem;

        OblaTec.BusinessSuite.BusinessSuiteBase.FillDocumentInfos(documentInfo, configurationXML, extractionLanguageId);

        return GetDocumentInfo(documentInfo, extractionLanguageId, fileName);
      }
      catch (Exception exception)
      {
        portal.Trace.Log(exception, businessItem);
      }

      return null;
    }


    /// <summary>
    /// On the download path, configurationXML and extractionLanguageId are not used, and the CSV
    /// bytes go straight to the data file. Every exception is logged, so the returned task
    /// completes without faulting.
    /// </summary>
    public async Task CreateDocumentInfosAsync(long documentId, string localDocumentFilePath, string configurationXML, long extractionLanguageId = 0 )
    {
      try
      {
        if (cPortalConnection.IsConfigured)
        {
          await WriteDocumentInfoCSVViaCPortalAsync((int)documentId, localDocumentFilePath, CancellationToken.None ).ConfigureAwait(false);
        }
        else
        {
          BusinessItem businessItem = null;
          try
          {
            businessItem = portal.OpenItem(documentId, BusinessItem.OpenStyle.OpenReadOnly);
            var createdInfos = GetCreatedDocumentInfoViaBusinessItem( businessItem, configurationXML, localDocumentFilePath, extractionLanguageId);
            // If createdInfos is null, WriteLine still runs and the data file holds only a line
            // break.
            WriteDocumentInfos( localDocumentFilePath, createdInfos );
          }
          finally
          {
            BusinessItem.CloseItemIfOpen(businessItem);
          }
        }
      }
      catch (Exception ex)
      {
        portal.Trace.Log(ex);
      }
    }

    /// <summary>
    /// FileMode.Create truncates any existing data file. StreamWriter with Encoding.UTF8 emits a
    /// byte-order mark, and WriteLine adds one more line break after data that already ends in one.
    /// </summary>
    public void WriteDocumentInfos( string localDocumentFilePath, string data )
    {
      try
      {
        var fi = new FileInfo( localDocumentFilePath );
        using ( var fs = new FileStream( fi.DirectoryName + SerialLetterName, FileMode.Create, FileAccess.Write ) )
        {
          StreamWriter writer = null;
          try
          {
            writer = new StreamWriter( fs, Encoding.UTF8 );
            writer.WriteLine(data);
          }
          finally
          {
            if( writer != null )
            {
              // Disposing the writer also closes fs, so the outer using disposes an already-closed
              // stream.
              writer.Dispose();
            }
          }
        }
      }
      catch (Exception e)
      {
        portal.Trace.Log( e );
      }
    }

    /// <summary>
    /// All COM calls go through Application.ActiveDocument rather than the passed document itself,
    /// so the passed document is expected to be the active one.
    /// </summary>
    public void LinkDocumentInfos( Document document, string documentFilePath )
    {
      try
      {
        var fileInfo = new FileInfo( documentFilePath );
        var dataFile = fileInfo.DirectoryName + SerialLetterName;

        dynamic applicationDocument = document.InnerDocument;
        applicationDocument.Application.ActiveDocument.MailMerge.MainDocumentType = WdFormLetters;
        // Opening the data file for reading first detects an unreadable file before Word sees it.
        // Any failure shows the "locked" message to interactive users and is rethrown. The outer
        // catch then logs it, and the data source is never attached.
        try
        {
          using ( System.IO.FileStream fs = System.IO.File.OpenRead( dataFile ) )
          {
            fs.Close();
          }
        }
        catch
        {
          if ( portal.Application.Interactive )
          {
            portal.Application.StartItem.ShowInformation( "WordDataFileIsLocked", "WordDataFileIsLockedTitle", true, null );
          }
          throw;
        }

        // Attaches the data file without conversion prompts, without a live link and without a
        // recent-files entry.
        applicationDocument.Application.ActiveDocument.MailMerge.OpenDataSource( Name: dataFile,
                                                                                  ConfirmConversions: false,
                                                                                  LinkToSource: false,
                                                                                  AddToRecentFiles: false,
                                                                                  PasswordDocument: string.Empty,
                                                                                  PasswordTemplate: string.Empty,
                                                                                  WritePasswordDocument: string.Empty,
                                                                                  WritePasswordTemplate: string.Empty,
                                                                                  Revert: false,
                                                                                  Format: 0,
                                                                                  Connection: string.Empty,
                                                                                  SQLStatement: string.Empty,
                                                                                  SQLStatement1: string.Empty );

        // The fields are updated after the data source is attached, so merge fields show the
        // values from the data file.
        applicationDocument.Application.ActiveDocument.MailMerge.ViewMailMergeFieldCodes = WdToggle;
        applicationDocument.Application.ActiveDocument.Fields.Update();
      }
      catch (Exception exception)
      {
        portal.Trace.Log( exception, portal );
      }
    }

    /// <summary>
    /// This overload has no try/catch, so COM errors reach the caller.
    /// </summary>
    public void UnlinkDocumentInfos( Document document )
    {
      dynamic wordApplicationActiveDocument = document.InnerDocument;
      wordApplicationActiveDocument.Application.ActiveDocument.MailMerge.MainDocumentType = WdNotAMergeDocument;
    }

    public void UnlinkDocumentInfos( string filePath )
    {
      try
      {
        // Opens the file, resets its merge type and closes it; errors are only logged.
        var wordDocument = new Document( portal, filePath, AccessMethod.Open );
        UnlinkDocumentInfos( wordDocument );
        wordDocument.Close( false );
      }
      catch ( Exception e )
      {
        portal.Trace.Log( e, portal );
      }
    }


    /// <summary>
    /// Downloads the latest available serialLetter data and updates the existing file accordingly.
    /// </summary>
    /// <param name="id">The id of the serial letter document including it's serial letter data source.</param>
    /// <param name="filePath">The path in which the serial letter document is located.</param>
    public async Task<string> RefreshSerialLetterDataAsync(long id, string filePath)
    {
      // The file must be written before UpdateSerialLetterDetached runs, because linking reads it
      // from disk. docInfos can be null on the local path, which leaves the file with only a line
      // break.
      var docInfos = await GetCreatedDocumentInfosAsync(id, filePath ).ConfigureAwait(false);
      WriteDocumentInfos(filePath, docInfos);
      UpdateSerialLetterDetached(filePath);
      return docInfos;
    }

    /// <summary>
    /// Linking refreshes the merge fields from the data file. Unlinking right after resets the
    /// document type before the document is closed with true.
    /// </summary>
    private void UpdateSerialLetterDetached(string filePath)
    {
      try
      {
        var wordDocument = new Document( portal, filePath, AccessMethod.Open );
        LinkDocumentInfos( wordDocument, filePath);
        UnlinkDocumentInfos( wordDocument );
        wordDocument.Close( true );
      }
      catch ( Exception exception )
      {
        portal.Trace.Log( exception, portal);
      }
    }

    /// <summary>
    /// The file is created and truncated before the download starts, so a failed or cancelled
    /// download leaves an empty or partial file. The token is passed to the request and the writes
    /// but not to ReadAsync.
    /// </summary>
    private async Task WriteDocumentInfoCSVViaCPortalAsync(int documentId, string localPath, CancellationToken cancellationToken)
    {
      FileInfo fileInfo = new FileInfo(localPath);
      using (var fs = new FileStream(fileInfo.DirectoryName + SerialLetterName, FileMode.Create, FileAccess.Write))
      {
        using (var fileResponse = await cPortalConnection.Client.ApiV1PrimeDocumentDownloadDocumentCsvDataSourceAsync(documentId, cancellationToken).ConfigureAwait(false))
        {
          var buffer = new byte[0x20000];
          var transferredBytes = 0;
          while ((transferredBytes = await fileResponse.Stream.ReadAsync(buffer, 0, buffer.Length)) > 0)
          {
            await fs.WriteAsync(buffer, 0, transferredBytes, cancellationToken);
          }
        }
      }
    }

    /// <summary>
    /// The table's columns are filtered by name and collected into a SortedDictionary, which orders
    /// them with the default string comparer. Both passes walk this same order, so header names and
    /// values line up. A duplicate column name makes Add throw, and the caller turns that into a
    /// null result.
    /// </summary>
    private string GetDocumentInfo(OblaTec.BusinessSuite.BusinessSuiteBase.DocumentInfo di, long extractionLanguageID, string fileName)
    {
      // This string builder is used for building the line which will be written to the csv
      // via csv column, csv value, csv value ...
      var line = new StringBuilder();

      // These contain the column names which should be used to create the corresponding result values according to the column name list (since there are date values
      // which are represented by a date time value but contain several different string values)
      HashSet<string> valueColumnNames = new HashSet<string>();
      HashSet<string> dateColumnNames = new HashSet<string>();

      // Since the names are sorted to enable a predefined column order again they are put into a dictionary to reorder the column names.
      SortedDictionary<string, Column> columns = new SortedDictionary<string, Column>();
      for (int i = 0; i < di.Table.Columns.Count; i++)
      {
        Column col = di.Table.Columns.get_Column(i);
        if (col.Name != string.Empty && IsWordConfigurationColumn(col.Name))
        {
          columns.Add(col.Name, col);
        }
      }

      // The header pass records each column as date, value or skipped. Columns of type tLong fall
      // into neither set, so they are left out of both the header and the values.
      foreach (var column in columns.Values)
      {
        ProcessColumn(column, dateColumnNames, valueColumnNames, line);
      }

      // Start the actual values
      line.Append("\r\n");

      // hasStarted decides whether a value gets a leading separator. Example: for date column A,
      // long column B and text column C, the values read A, A_Short, A_Medium, A_Long, then ";"
      // and C, with B missing.
      bool hasStarted = false;
      foreach (var column in columns.Values)
      {
        if(dateColumnNames.Contains(column.Name))
        {
          SetDateValues(di.Table.GetValueAsDateTime(0, column.Index), line, hasStarted, extractionLanguageID);
        }
        else if (valueColumnNames.Contains(column.Name))
        {

          // Values are read only from row 0, so only one record is ever produced.
          var value = ProcessFormattedText(column, di.Table.GetValueAsString(0, column.Index), fileName);
          AppendValue(MakeTextWordConfigurationConform(value), line, hasStarted);
        }

        // This flag becomes true once any column has written values and stays true after that.
        hasStarted = hasStarted || dateColumnNames.Contains(column.Name) || valueColumnNames.Contains(column.Name);
      }
      line.Append("\r\n");

      return line.ToString();
    }

    /// <summary>
    /// Picture columns turn a document id into a local file path. BW2 HTML and RTF values become
    /// plain text; RTF is trimmed, and a null conversion result becomes an empty string. All other
    /// values pass through unchanged.
    /// </summary>
    private string ProcessFormattedText(Column column, string value, string fileName)
    {
      // Embed pictures is a bit different, since this value isn't a BW2Format and also is a value pointing to a document id
      if (column.Name.EndsWith("EMBEDPICTURE", StringComparison.InvariantCultureIgnoreCase))
      {
        return ProcessEmbeddedPicture(value, fileName);
      }
      else if ( FormattedTextConverter.IsBw2Html( value ) )
      {
        return FormattedTextConverter.Html2Text( value );
      }
      else if ( TextConverter.IsRtf( value ) )
      {
        return TextConverter.RTFToText( value )?.Trim() ?? string.Empty;
      }
      else
      {
        return value;
      }
    }

    private string ProcessEmbeddedPicture(string pictureIdString, string fileName)
    {
      long pictureId;

      // A non-numeric or zero id gives an empty field and opens no item.
      if (!long.TryParse(pictureIdString, out pictureId) || pictureId == 0)
      {
        return string.Empty;
      }

      OblaTec.BusinessSuite.Documents.FileDocument picture = null;
      try
      {
        picture = portal.OpenTypedItem<OblaTec.BusinessSuite.Documents.FileDocument>(pictureId, Business.Constants.DocumentManagement.Objects.Document.Id, BusinessItem.OpenStyle.OpenReadOnly);
        var pictureName = picture.GetDocumentCopy();

        // The copy goes into the target document's folder under the source copy's file name, so
        // pictures with the same name overwrite each other.
        var pictureFileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fileName), System.IO.Path.GetFileName(pictureName));
        if (File.Exists(pictureFileName))
        {
          // Setting only Archive clears attributes such as ReadOnly, which would otherwise make
          // the overwriting copy fail.
          File.SetAttributes(pictureFileName, FileAttributes.Archive);
        }

        File.Copy(pictureName, pictureFileName, true);
        return pictureFileName;
      }
      finally
      {
        OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(picture);
      }
    }

    /// <summary>
    /// Date columns produce four header names, long columns produce none, and all other types
    /// produce one. The two sets remember each choice so the value pass can repeat it.
    /// </summary>
    private void ProcessColumn(Column column, HashSet<string> dateCols, HashSet<string> columns, StringBuilder line)
    {
      switch (column.DataType)
      {
        case OblaTec.BW2Global.DataTypeEnum.tDate:
          if (dateCols.Add(column.Name))
          {
            AppendDateColumn(column.Name, line);
          }
          break;

        case OblaTec.BW2Global.DataTypeEnum.tLong:
          break;
        default:
          if (columns.Add(column.Name))
          {
            AppendColumn(column.Name, line);
          }
          break;
      }

    }

    /// <summary>
    /// Names ending in _id or _boid (case-insensitive), and the configuration XML column itself,
    /// never appear in the data file.
    /// </summary>
    private bool IsWordConfigurationColumn(string columnName)
    {
      if (columnName.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) ||
        columnName.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) ||
        string.Equals(columnName, "document_wordautomationconfigurationxml", StringComparison.CurrentCultureIgnoreCase))
      {
        return false;
      }
      return true;
    }

    /// <summary>
    /// For example, "Due" becomes Due, Due_Short, Due_Medium, Due_Long, in the same order
    /// SetDateValues writes its four values.
    /// </summary>
    private void AppendDateColumn(string colName, StringBuilder line)
    {
      AppendColumn(colName, line);
      AppendColumn(colName + "_Short", line);
      AppendColumn(colName + "_Medium", line);
      AppendColumn(colName + "_Long", line);
    }

    private void AppendColumn(string columName, StringBuilder line)
    {
      columName = MakeTextWordConfigurationConform(columName);
      // Because the header is built first, an empty builder means this is the first column, which
      // gets no separator.
      if (line.Length > 0)
      {
        line.Append(";");
      }
      line.Append(columName);
    }

    private string MakeTextWordConfigurationConform(string text)
    {
      if (text.IsEmpty())
      {
        return string.Empty;
      }

      // Quotes are doubled CSV-style: the text He said "hi" becomes "He said ""hi""". Empty text
      // returns an empty string without quotes.
      return "\"" + text.Replace("\"", "\"\"") + "\"";
    }

    private void SetDateValues(DateTime value, StringBuilder line, bool hasStarted, long extractionLanguageID)
    {
      var culture = System.Threading.Thread.CurrentThread.CurrentCulture;

      if (extractionLanguageID != 0)
      {
        // The culture comes from the language dimension's text when it is non-empty; otherwise the
        // thread culture is used. An unknown culture name makes CreateSpecificCulture throw, and
        // the caller turns that into a null result.
        var languageCodeForThisRecord = portal.Cache.GetItemText(extractionLanguageID, "[{Dimension_CustomVarchar02}]");

        if (!languageCodeForThisRecord.IsEmpty())
        {
          culture = System.Globalization.CultureInfo.CreateSpecificCulture(languageCodeForThisRecord);
        }
      }

      string dateTimeString,
        shortDateFormatStr,
        mediumDateFormatStr,
        mediumMediumDateFormatStr;

      dateTimeString = string.Empty;
      shortDateFormatStr = string.Empty;
      mediumDateFormatStr = string.Empty;
      mediumMediumDateFormatStr = string.Empty;

      // A zero-tick value gives four empty fields.
      if (value.Ticks == 0)
      {
        dateTimeString = MakeTextWordConfigurationConform(string.Empty);
        shortDateFormatStr = dateTimeString;
        mediumDateFormatStr = dateTimeString;
        mediumMediumDateFormatStr = dateTimeString;
      }
      else if (value.TimeOfDay.Ticks == 0)
      {
        dateTimeString = value.ToString(culture.DateTimeFormat.ShortDatePattern, culture);
        shortDateFormatStr = dateTimeString;
        mediumDateFormatStr = dateTimeString;
        mediumMediumDateFormatStr = dateTimeString;
      }
      else
      {
        // A date with a time gives date plus time, the short date, the "d. MMMM yyyy" text and the
        // long-date pattern; the long-date value is left unquoted.
        var time = value.ToString(culture.DateTimeFormat.ShortTimePattern, culture);
        var shortDate = value.ToString(culture.DateTimeFormat.ShortDatePattern, culture);

        dateTimeString = MakeTextWordConfigurationConform(shortDate + " " + time);
        shortDateFormatStr = MakeTextWordConfigurationConform(shortDate);
        mediumDateFormatStr = MakeTextWordConfigurationConform(value.ToString("d. MMMM yyyy", culture));
        mediumMediumDateFormatStr = value.ToString(culture.DateTimeFormat.LongDatePattern, culture);
      }

      // Only the first of the four values uses the caller's hasStarted. The other three always get
      // a separator because they follow it.
      AppendValue(dateTimeString, line, hasStarted);
      AppendValue(shortDateFormatStr, line, true);
      AppendValue(mediumDateFormatStr, line, true);
      AppendValue(mediumMediumDateFormatStr, line, true);
    }

    /// <summary>
    /// The separator goes before the value, so the first value on a line must be passed false.
    /// </summary>
    private void AppendValue(string value, StringBuilder line, bool hasStarted)
    {
      if (hasStarted)
      {
        line.Append(";");
      }
      line.Append(value);
    }
  }
}
