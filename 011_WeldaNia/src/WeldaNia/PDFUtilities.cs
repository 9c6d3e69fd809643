/*
 * Builds one combined PDF for a project with iTextSharp. Each input is used as is when it is a
 * PDF, converted through GSUtilities otherwise, or replaced by a bundled placeholder when missing,
 * and its pages are copied in list order into Project.pdf. The Ghostscript temp directory must
 * exist before conversion writes into it. Its files are cleared only after the merge, because
 * converted PDFs are read from there during it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using iTextSharp.text.pdf;
using iTextSharp.text;

namespace WeldaNia
{
    public class PDFUtilities
    {
        public static void CreateProjectPDF(string projectRootDir, List<string> inputFileList)
        {
            string sProjectPDF = System.IO.Path.Combine(projectRootDir, "Project.pdf");

            if (!Directory.Exists(PELTELINAutoCADEnvironment.GSTempDirectory))
            {
                System.IO.Directory.CreateDirectory(PELTELINAutoCADEnvironment.GSTempDirectory);
            }

            PDFUtilities.MergePDFFiles(sProjectPDF, inputFileList);

            // GetFiles is not recursive, so only files directly in the temp directory are deleted
            // and subfolders remain.
            DirectoryInfo gsTemp = new DirectoryInfo(PELTELINAutoCADEnvironment.GSTempDirectory);
            foreach (FileInfo file in gsTemp.GetFiles("*.*"))
            {
                file.Delete();
            }

        }

        /// <summary>
        /// The output file is created from the first input, so an empty list writes no file at all.
        /// </summary>
        public static void MergePDFFiles(string outputFilePath, List<string> inputFileList)
        {
            Document document = null;
            PdfWriter writer = null;
            PdfContentByte contentByte = null;
            PdfImportedPage page = null;
            FileStream output = null;

            bool firstfile = true;

            foreach (string inputFile in inputFileList)
            {
                string inputFilePdf = "";

                if (File.Exists(inputFile))
                {
                    // The match ignores case. An unconvertible type, which ConvertFile2PDF hands
                    // back unchanged, reaches PdfReader as it is.
                    if (inputFile.EndsWith(".pdf", true, null))
                    {
                        inputFilePdf = inputFile;
                    }
                    else
                    {
                        inputFilePdf = GSUtilities.ConvertFile2PDF(inputFile);
                    }
                }
                else
                {
                    // a missing input gets the library's own "missing" page (Properties.Resources.missing)
                    inputFilePdf = null;
                }

                //merge pdf files
                PdfReader reader = inputFilePdf == null ? new PdfReader(Properties.Resources.missing) : new PdfReader(inputFilePdf);
                if (firstfile)
                {
                    // The document starts at the first input's page-1 size, but each page below
                    // resets the size, so mixed sizes are kept.
                    document = new Document(reader.GetPageSizeWithRotation(1));

                    output = new FileStream(outputFilePath, FileMode.Create);
                    writer = PdfWriter.GetInstance(document, output);

                    document.Open();
                    contentByte = writer.DirectContent;
                    firstfile = false;
                }
                int pages = reader.NumberOfPages;
                for (int i = 1; i <= pages; i++)
                {
                    // This must come before NewPage, which gives the new page whatever size is set
                    // at that moment.
                    document.SetPageSize(reader.GetPageSizeWithRotation(i));
                    document.NewPage();

                    page = writer.GetImportedPage(reader, i);

                    // Draws the imported page with a matrix that undoes its rotation. For 90, a
                    // 612 x 792 page reported as 792 x 612 maps by x' = y and y' = 612 - x onto
                    // the 792 x 612 page. Any rotation other than 0, 90, 180 or 270 leaves the new
                    // page blank.
                    switch (reader.GetPageRotation(i))
                    {
                        case 0:
                            contentByte.AddTemplate(page, 1, 0, 0, 1, 0, 0);
                            break;
                        case 90:
                            contentByte.AddTemplate(page, 0, -1f, 1, 0, 0, reader.GetPageSizeWithRotation(i).Height);
                            break;
                        case 180:
                            contentByte.AddTemplate(page, -1f, 0, 0, -1f, reader.GetPageSizeWithRotation(i).Width, reader.GetPageSizeWithRotation(i).Height);
                            break;
                        case 270:
                            contentByte.AddTemplate(page, 0, 1f, -1, 0, reader.GetPageSizeWithRotation(i).Width, 0);
                            break;
                        default:
                            break;
                    }

                }
            }
            // document stays null when the list is empty, so nothing is closed and no output file
            // exists.
            if (document != null)
            {
                document.Close();
                // the writer flushes the stream it was handed but leaves it open
                output.Close();
            }
        }
    }
}
