/* Stand-in for the Windows DLL Sekurity.dll, which can't be had here: built as libSekurity.so beside
   PrintKes.exe, where Mono finds it for Declare ... Lib "Sekurity.dll". The protection check stays in
   force: OpenProtectedKES never turns a .sek file into a KES file and always answers 0 (refused). */
unsigned char OpenProtectedKES(const unsigned char *sekFilename, const unsigned char *kesFilename, long long window)
{
    (void)sekFilename;
    (void)kesFilename;
    (void)window;
    return 0;
}
