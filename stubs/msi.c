/* Stand-in for Windows Installer (msi.dll), which can't be had here: a plain native library, built
   with gcc into libmsi.so, that exports the two functions src/AutoUpdate.vb declares. It installs
   nothing: it opens the package at the Windows-style path it is given, checks that it begins with the
   compound file signature that every Windows Installer package has, and says so on stderr. */
#include <stdio.h>
#include <string.h>

#define ERROR_SUCCESS 0
#define ERROR_INSTALL_PACKAGE_OPEN_FAILED 1619
#define ERROR_INSTALL_PACKAGE_INVALID 1620

static const unsigned char signature[8] = {0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1};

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
    unsigned char header[8];
    FILE *package;
    size_t length;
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
    length = fread(header, 1, sizeof header, package);
    fclose(package);
    if (length != sizeof header || memcmp(header, signature, sizeof header) != 0) {
        fprintf(stderr, "msi stand-in: not a Windows Installer package: %s\n", path);
        return ERROR_INSTALL_PACKAGE_INVALID;
    }
    fprintf(stderr, "msi stand-in: installed %s (UI level %d, command line \"%s\")\n", path, ui_level,
            command_line ? command_line : "");
    return ERROR_SUCCESS;
}
