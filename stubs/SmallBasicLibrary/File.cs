// Stand-in for Small Basic's runtime library: File, line-numbered text files (lines from 1).
using System.Collections.Generic;
using System.IO;

namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class File
    {
        private static List<string> ReadLines(string filePath)
        {
            var lines = new List<string>();
            if (!System.IO.File.Exists(filePath)) return lines;
            using (var reader = new StreamReader(filePath))
                for (string line; (line = reader.ReadLine()) != null;) lines.Add(line);
            return lines;
        }

        public static Primitive ReadLine(Primitive filePath, Primitive lineNumber)
        {
            var lines = ReadLines(filePath);
            int n = lineNumber;
            return n >= 1 && n <= lines.Count ? lines[n - 1] : "";
        }

        // Sets line n, adding empty lines before it as needed; the file and its folder are made.
        public static Primitive WriteLine(Primitive filePath, Primitive lineNumber, Primitive contents)
        {
            try
            {
                var lines = ReadLines(filePath);
                int n = lineNumber;
                while (lines.Count < n) lines.Add("");
                lines[n - 1] = contents;
                string folder = Path.GetDirectoryName(Path.GetFullPath(filePath));
                Directory.CreateDirectory(folder);
                System.IO.File.WriteAllLines(filePath, lines);
                return "SUCCESS";
            }
            catch (System.Exception)
            {
                return "FAILED";
            }
        }

        public static Primitive ReadContents(Primitive filePath) =>
            System.IO.File.Exists(filePath) ? System.IO.File.ReadAllText(filePath) : "";

        public static Primitive GetDirectories(Primitive directoryPath)
        {
            var map = new Dictionary<Primitive, Primitive>();
            try
            {
                string[] folders = Directory.GetDirectories(directoryPath);
                System.Array.Sort(folders, System.StringComparer.Ordinal);
                for (int i = 0; i < folders.Length; i++) map[i + 1] = folders[i];
            }
            catch (IOException) { }
            catch (System.UnauthorizedAccessException) { }
            return Primitive.ConvertFromMap(map);
        }
    }
}
