/*
 * Runs a looping console menu over a working folder next to the executable: files are copied into
 * it, listed with details read through CSmeta, converted one by one into a chosen EType format
 * under a Result subfolder, or removed all at once. When enough command-line arguments are given,
 * a single file is converted directly instead, and the SaveAs result becomes the process exit
 * code. Main loops over the menu after each action, and the program ends only through
 * Environment.Exit. Files whose conversion fails are
 * moved into an Errors subfolder so later runs skip them.
 */
using System;
using System.IO;
using Microsoft.VisualBasic;

using ToSmeta;

namespace ConvertGS
{
    class Program
    {
        /// <summary>
        /// Every method works relative to this Test folder under the application base directory;
        /// Result and Errors are created beneath it.
        /// </summary>
        private static readonly string WorkPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Test");

        static void Main()
        {
            #region AsConsole
            // GetCommandLineArgs puts the program path at index 0, so more than two elements means
            // at least an input file and an output folder were passed.
            string[] args = Environment.GetCommandLineArgs();
            if (args.Length > 2)
            {
                // RunAsCmd always ends in Environment.Exit, so the menu below is not reached in
                // that case.
                RunAsCmd(args);
            }
            #endregion

            while (true)
            {
                Console.Title = "Сметный конвертер";
                Console.Clear();
                Console.WriteLine($" Версия ToSmeta: {Module1.GetVersion()}");
                Console.WriteLine($" Рабочая папка: {WorkPath}");
                Console.WriteLine(FileInfo());
                Console.WriteLine();
                Console.WriteLine("_______________Выберите действие________________");
                Console.WriteLine();
                Console.WriteLine(@" 1 - Загрузить файл сметы");
                Console.WriteLine(@" 2 - Конвертировать в Smeta.ru(Б) (XML)");
                Console.WriteLine(@" 3 - Конвертировать в Атомсмета(Б) (XML)");
                Console.WriteLine(@" 4 - Конвертировать в Гранд (XML)");
                Console.WriteLine(@" 5 - Конвертировать в Smeta.ru (Р) (XML)");
                Console.WriteLine(@" 6 - Конвертировать в Атомсмета (Р) (XML)");
                Console.WriteLine(@" 7 - Конвертировать в Smeta.ru (БР) (XML)");
                Console.WriteLine(@" 8 - Конвертировать в Атомсмета (БР) (XML)");
                Console.WriteLine(@" 9 - Удалить файлы");
                Console.WriteLine(@" 0 - <<Выход>>");

                // Any key not listed falls to default and still reaches the pause and the redraw
                // below.
                switch (Console.ReadKey().KeyChar)
                {
                    case '1':
                        Console.WriteLine(FileIn());
                        // Going round the loop right away redraws the header and file table, so a newly
                        // loaded file shows at once without the key pause that the other actions get.
                        continue;
                    case '2':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eSmetaRUXML));
                        break;
                    case '3':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eAtomXML));
                        break;
                    case '4':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eGrandXML));
                        break;
                    case '5':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eSmetaRUXMLRes));
                        break;
                    case '6':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eAtomXMLRes));
                        break;
                    case '7':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eSmetaRUXMLAll));
                        break;
                    case '8':
                        Console.Clear();
                        Console.WriteLine(ToFormat(EType.eAtomXMLAll));
                        break;
                    case '9':
                        Console.Clear();
                        Console.WriteLine(DelTest());
                        break;
                    case '0':
                        Environment.Exit(0);
                        break;
                    default:
                        break;
                }

                Console.ReadKey();
            }
        }

        /// <summary>
        /// Converts every top-level file of the working folder to SmType; GetFiles does not
        /// descend, so files already in Result or Errors are not picked up again. Unlike the
        /// listing, no file names are skipped here.
        /// </summary>
        private static string ToFormat(EType SmType)
        {
            DirectoryInfo W = new DirectoryInfo(WorkPath);
            if (!W.Exists)
            {
                Directory.CreateDirectory(WorkPath);
            }

            var R = new DirectoryInfo(Path.Combine(WorkPath, "Result"));
            if (!R.Exists)
            {
                Directory.CreateDirectory(R.FullName);
            }

            foreach (FileInfo FIn in W.GetFiles())
            {
                var smt = new CSmeta(FIn.FullName);
                // SaveAs returning 0 counts as success; any other value takes the failure branch.
                if (smt.SaveAs(SmType, Path.Combine(WorkPath, "Result")) == 0)
                {
                    Console.WriteLine(smt.Log);

                    Console.ForegroundColor = ConsoleColor.DarkGreen;

                    Console.WriteLine($"Конвертация файла '{FIn.Name}' произведена успешно ({smt.ElapsedTime})!");
                    
                    Console.ResetColor();
                }
                else
                {
                    Console.WriteLine(smt.Log);
                    Console.ForegroundColor = ConsoleColor.Red;
                    
                    var R2 = new DirectoryInfo(Path.Combine(WorkPath, "Errors"));
                    if (!R2.Exists)
                    {
                        Directory.CreateDirectory(R2.FullName);
                    }

                    try
                    {
                        // A file of the same name left in Errors by an earlier run is replaced. If
                        // the move throws, the file stays in place and the message reports it as
                        // busy, so it will be tried again on the next run.
                        FIn.MoveTo(Path.Combine(R2.FullName, FIn.Name), true);

                        Console.WriteLine($"Файл '{FIn.Name}' перемещен в Errors!");
                    }
                    catch
                    {
                        Console.WriteLine($"Файл '{FIn.Name}' занят!");
                    }
                    Console.WriteLine($"Конвертация файла '{FIn.Name}' закончилась ошибкой!");

                    Console.ResetColor();
                }
            }
            return "Для продолжения нажмите любую клавишу";
        }

        /// <summary>
        /// Pads a name to Width, or cuts it so the extension stays visible after a tilde. With
        /// Width 64 and a 70-character name ending in ".xml", the range 0..59 keeps 59 characters,
        /// then "~" and ".xml" bring the result to exactly 64.
        /// </summary>
        private static string ShortFileName(string FName, int Width)
        {
            FileInfo F = new FileInfo(FName);
            string Ext = F.Extension;
            return FName.Length <= Width ? FName + Strings.Space(Width - FName.Length) : $"{FName[0..(Width - Ext.Length - 1)]}~{Ext}";
        }

        /// <summary>
        /// ByLeft pads on the left so numeric columns line up on the right. A value longer than
        /// Width keeps Width-1 characters plus "~", so "1234567890" at width 9 becomes "12345678~".
        /// </summary>
        private static string ValueByWidth(string Value, int Width, bool ByLeft = false)
        {
            if (Value.Length <= Width)
            {
                return ByLeft ? Strings.Space(Width - Value.Length) + Value : Value + Strings.Space(Width - Value.Length);
            }
            return $"{Value[0..(Width - 1)]}~";
        }

        /// <summary>
        /// Builds the text table shown under the header; a file whose details cannot be read is left
        /// out, and if any other step throws, only the not-found message is returned.
        /// </summary>
        private static string FileInfo()
        {
            string Text;

            var W = new DirectoryInfo(WorkPath);

            try
            {
                Text = "****************************************************************************************************************" + "\r\n" +
                       "*                                Файл                              *   Размер  *    Тип     * Позиций *Поддерж.*" + "\r\n" +
                       "****************************************************************************************************************" + "\r\n";

                // When the folder has just been created, GetFiles below finds nothing, and only
                // the table frame is returned.
                if (!W.Exists)
                {
                    Directory.CreateDirectory(WorkPath);
                }

                foreach (FileInfo FIn in W.GetFiles())
                {
                    try
                    {
                        // A CSmeta is built for every file, including the two names filtered out just
                        // below, before the filter runs.
                        var smt = new CSmeta(FIn.FullName);

                        // Data.xml and Properties.txt are kept out of the table.
                        if (FIn.Name != "Data.xml" && FIn.Name != "Properties.txt")
                        {
                            Text += $"* {ShortFileName(smt.FileName, 64)} * {ValueByWidth(smt.FileSize.ToString(), 9, true)} * {ValueByWidth(smt.FileType.ToString(), 10)} * {ValueByWidth(smt.PosCount.ToString(), 7, true)} * {ValueByWidth(smt.Supported.ToString(), 6)} *" + "\r\n";
                        }
                    }
                    catch
                    {
                    }
                }

                Text += "****************************************************************************************************************";
                return Text;
            }
            catch
            {
            }
            return "Файлы не найдены";
        }

        private static string FileIn()
        {
            Console.WriteLine();
            Console.Write("Укажите расположение файла для загрузки:");

            string s = Console.ReadLine();
            
            // Quotes are stripped so a path pasted or dropped in quotes still resolves.
            s = s.Replace("\"", "");
            try
            {
                // The copy keeps the source file name, so a later file with the same name lands on
                // the same path in the working folder.
                string TemporaryPath = Path.Combine(WorkPath, Path.GetFileName(s));
                Microsoft.VisualBasic.FileSystem.FileCopy(s, TemporaryPath);

                // Success is judged only by whether the target file exists after the copy.
                if (new FileInfo(TemporaryPath).Exists)
                {
                    return "Файл загружен! ";
                }

                Console.ForegroundColor = ConsoleColor.Red;
                Console.Write("Путь указан неверно!");
                Console.ResetColor();
            }
            catch (Exception ex)
            {
                Console.ForegroundColor = ConsoleColor.Red;
                Console.Write(ex.Message);
                Console.ResetColor();
            }
            // Failure returns an empty string because the error text has already been written in
            // red.
            return "";
        }

        private static string DelTest()
        {
            try
            {
                // Removes the whole Test folder recursively, Result and Errors included; a failure
                // returns its message instead of the success message, and later actions recreate
                // the folder.
                Directory.Delete(WorkPath, true);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
            return "Файлы удалены!";
        }

        /// <summary>
        /// Expects args[1] as the input file, args[2] as the output folder and an optional args[3]
        /// switch: "-r" selects eSmetaRUXMLRes, "-b" eSmetaRUXML, "-e" eGrandXML, and "-en"
        /// eGrandXML with the extra true argument; with no switch, eSmetaRUXML is used.
        /// </summary>
        private static void RunAsCmd(string[] args)
        {
#pragma warning disable CS8622 // Допустимость значений NULL для ссылочных типов в параметре не соответствует целевому объекту делегирования (возможно, из-за атрибутов допустимости значений NULL).
            var smt = new CSmeta(args[1], true);
#pragma warning restore CS8622 // Допустимость значений NULL для ссылочных типов в параметре не соответствует целевому объекту делегирования (возможно, из-за атрибутов допустимости значений NULL).

            // An unrecognised switch matches none of the branches, so nothing is saved and the
            // process exits with this initial 1, as SaveAs does when there is nothing to write.
            int result = 1;
            if (args.Length == 3)
            {
                result = smt.SaveAs(EType.eSmetaRUXML, args[2]);
            }
            else
            {
                if (args[3] == "-r")
                {
                    result = smt.SaveAs(EType.eSmetaRUXMLRes, args[2]);
                }

                if (args[3] == "-b")
                {
                    result = smt.SaveAs(EType.eSmetaRUXML, args[2]);
                }

                if (args[3] == "-e")
                {
                    result = smt.SaveAs(EType.eGrandXML, args[2]);
                }

                if (args[3] == "-en")
                {
                    result = smt.SaveAs(EType.eGrandXML, args[2], true);
                }
            }
            // The SaveAs result is passed on as the exit code, so callers can detect failure by a
            // nonzero value.
            Environment.Exit(result);
        }
    }
}
