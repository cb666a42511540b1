// Stand-in for BF, the program that BFShellHelper opens the selected files in: it prints each path it is given and that file's size.
foreach (var path in args)
    System.Console.WriteLine("BF opened {0}: {1} bytes", path, new System.IO.FileInfo(path).Length);
