/*
 * Packs a single file into a zip archive beside it and finds free file names in a folder.
 * ZipTheFile copies the file into a hidden staging directory, archives that directory with
 * SharpZipLib's FastZip, and removes the directory only after zipping succeeds. GetUnusedFileName
 * only probes the file system and creates nothing, so the returned name is free only at the moment
 * of the check.
 */
namespace GaldaTix.Utils.FileSystem
{
    using System;
    using System.Globalization;
    using System.IO;

    using ICSharpCode.SharpZipLib.Zip;

    public sealed class FileOperations
    {
        /// <summary>
        /// Архивирует файл в zip.
        /// </summary>
        public static string ZipTheFile(string filePath)
        {
            if (!File.Exists(filePath))
            {
                throw new FileNotFoundException("Архивируемый файл не существует.", filePath);
            }

            string directoryName = Path.GetDirectoryName(filePath);
            if (directoryName == null)
            {
                directoryName = string.Empty;
            }

            string filenameWithExt = Path.GetFileName(filePath);
            if (filenameWithExt == null)
            {
                throw new InvalidOperationException(string.Format("Не удается определить имя файла {0}.", filePath));
            }

            // The staging directory sits beside the file and takes its name with dots turned into
            // underscores, e.g. C:\data\report.xlsx gives C:\data\report_xlsx. CreateDirectory
            // returns the directory if it already exists, and assigning Attributes leaves Hidden
            // as the only attribute.
            DirectoryInfo dirToZip = Directory.CreateDirectory(Path.Combine(directoryName, filenameWithExt.Replace(".", "_")));
            dirToZip.Attributes = FileAttributes.Hidden;
            string pathInDirToZip = Path.Combine(dirToZip.FullName, filenameWithExt);
            // A copy left by an earlier run is removed first, because File.Copy without the
            // overwrite flag throws when the target exists.
            if (File.Exists(pathInDirToZip))
            {
                File.Delete(pathInDirToZip);
            }

            File.Copy(filePath, pathInDirToZip);
            // The archive name appends .zip to the whole original name, e.g. report.xlsx gives
            // report.xlsx.zip. Any older archive with that name is deleted before zipping.
            string resultFilePath = string.Format(CultureInfo.InvariantCulture, "{0}.zip", filePath);
            if (File.Exists(resultFilePath))
            {
                File.Delete(resultFilePath);
            }

            FastZip fz = new FastZip();
            try
            {
                // Archives the staging directory recursively with no filter, so the copied file is
                // stored under its own name.
                fz.CreateZip(resultFilePath, dirToZip.FullName, true, null);
            }
            catch
            {
                // Removes a partial archive, then rethrows the original exception.
                if (File.Exists(resultFilePath))
                {
                    File.Delete(resultFilePath);
                }

                throw;
            }

            dirToZip.Delete(true);
            return resultFilePath;
        }

        /// <summary>
        /// Функция возвращает незанятое имя файла.
        /// Если имя файла занято, к нему добавляется
        /// суффикс вида "(№)", и производится проверка,
        /// занято ли новое имя.
        /// </summary>
        /// <param name="desiredFilename">Желаемое имя файла.</param>
        /// <param name="folder">Папка для сохранения файла.</param>
        /// <returns>Свободное имя файла.</returns>
        public static string GetUnusedFileName(string desiredFilename, string folder)
        {
            // With no folder given, the folder comes from desiredFilename itself. For a bare name
            // this is an empty string, which Path.Combine treats as no folder.
            if (string.IsNullOrEmpty(folder))
            {
                folder = Path.GetDirectoryName(desiredFilename);
            }

            string filePath = folder == null
                                  ? desiredFilename
                                  : Path.Combine(folder, desiredFilename);
            if (!File.Exists(filePath))
            {
                return filePath;
            }

            // Numbering starts at 1 and the suffix goes before the extension. For example, if
            // report.txt and report(1).txt both exist, the loop tries report(1).txt and then
            // returns report(2).txt.
            int i = 1;
            string onlyName = Path.GetFileNameWithoutExtension(desiredFilename);
            string ext = Path.GetExtension(desiredFilename);
            do
            {
                filePath = Path.Combine(folder, string.Format(CultureInfo.InvariantCulture, "{0}({1}){2}", onlyName, i, ext));
                ++i;
            }
            while (File.Exists(filePath));
            return filePath;
        }
    }
}
