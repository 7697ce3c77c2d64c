/* Stand-in for Windows Installer (msi.dll), which can't be had here: a plain native library, built
   with gcc into libmsi.so, that exports the two functions src/AutoUpdate.vb declares. It installs
   nothing: it opens the package at the Windows-style path it is given and says so on stderr. */
#include <stdio.h>

#define ERROR_SUCCESS 0
#define ERROR_INSTALL_PACKAGE_OPEN_FAILED 1619

static int ui_level = 1; /* INSTALLUILEVEL_DEFAULT */

int MsiSetInternalUI(int level, void **window)
{
    int previous = ui_level;
    ui_level = level;
    return previous;
}

unsigned int MsiInstallProductA(const char *package_path, const char *command_line)
{
    char path[4096];
    FILE *package;
    char *c;

    snprintf(path, sizeof path, "%s", package_path ? package_path : "");
    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    package = fopen(path, "rb");
    if (package == NULL) {
        fprintf(stderr, "msi stand-in: cannot open package %s\n", path);
        return ERROR_INSTALL_PACKAGE_OPEN_FAILED;
    }
    fclose(package);
    fprintf(stderr, "msi stand-in: installed %s (UI level %d, command line \"%s\")\n", path, ui_level,
            command_line ? command_line : "");
    return ERROR_SUCCESS;
}
