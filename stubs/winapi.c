/*
 * Stand-in for the Windows API (user32.dll, kernel32.dll) that src/WindowsApi.vb declares.
 * Those DLLs do not exist off Windows; src/App.config maps both to this library with a dllmap
 * that applies off Windows only. Only the functions the program calls are here.
 * Build: gcc -shared -fPIC -o stubs/libwinapi.so stubs/winapi.c -lX11
 */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <mntent.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/statvfs.h>

#define VK_CONTROL 0x11
#define RSMB 0x52534D42u
#define MAX_VALUES 256

/* GetWindowLong / SetWindowLong: the values kept for each window and index. */
static struct { intptr_t hwnd; int index; int value; } values[MAX_VALUES];
static int value_count;

static int *find_value(intptr_t hwnd, int index, int create)
{
    for (int i = 0; i < value_count; i++)
        if (values[i].hwnd == hwnd && values[i].index == index)
            return &values[i].value;
    if (!create || value_count == MAX_VALUES)
        return NULL;
    values[value_count].hwnd = hwnd;
    values[value_count].index = index;
    values[value_count].value = 0;
    return &values[value_count++].value;
}

int GetWindowLong(intptr_t hwnd, int index)
{
    int *value = find_value(hwnd, index, 0);
    return value ? *value : 0;
}

int SetWindowLong(intptr_t hwnd, int index, int new_value)
{
    int *value = find_value(hwnd, index, 1);
    if (!value)
        return 0;
    int previous = *value;
    *value = new_value;
    return previous;
}

/* GetAsyncKeyState: the high bit is set while the key is down on the X display. */
static int key_down(Display *display, char keys[32], KeySym keysym)
{
    KeyCode code = XKeysymToKeycode(display, keysym);
    return code && (keys[code / 8] & (1 << (code % 8)));
}

short GetAsyncKeyState(int vkey)
{
    static Display *display;
    char keys[32];
    if (vkey != VK_CONTROL)
        return 0;
    if (!display && !(display = XOpenDisplay(NULL)))
        return 0;
    XQueryKeymap(display, keys);
    if (key_down(display, keys, XK_Control_L) || key_down(display, keys, XK_Control_R))
        return (short)0x8000;
    return 0;
}

/* SetForegroundWindow / ShowWindowAsync: the window manager is the host's; nothing to do here. */
int SetForegroundWindow(intptr_t hwnd)
{
    return hwnd != 0;
}

int ShowWindowAsync(intptr_t hwnd, int cmd_show)
{
    (void)cmd_show;
    return hwnd != 0;
}

static void copy_name(char *buffer, int size, const char *name)
{
    if (buffer && size > 0) {
        strncpy(buffer, name, (size_t)size - 1);
        buffer[size - 1] = '\0';
    }
}

/* GetVolumeInformation: the file system at the root; a drive root such as C:\ stands for /. */
int GetVolumeInformation(const char *root, char *volume_name, int volume_name_size,
                         uint32_t *serial, uint32_t *max_component_length, uint32_t *flags,
                         char *fs_name, int fs_name_size)
{
    const char *path = root;
    struct statvfs st;
    if (!root || (root[0] && root[1] == ':' && (root[2] == '\\' || root[2] == '/' || !root[2])))
        path = "/";
    if (statvfs(path, &st) != 0)
        return 0;

    if (serial)
        *serial = (uint32_t)(st.f_fsid ^ ((uint64_t)st.f_fsid >> 32));
    if (max_component_length)
        *max_component_length = (uint32_t)st.f_namemax;
    if (flags)
        *flags = 0x3; /* case-sensitive search, case-preserved names */
    copy_name(volume_name, volume_name_size, "");

    /* The file system type of the longest mount point that holds the path. */
    char type[64] = "";
    size_t best = 0;
    FILE *mounts = setmntent("/proc/mounts", "r");
    for (struct mntent *m; mounts && (m = getmntent(mounts));) {
        size_t length = strlen(m->mnt_dir);
        if (strncmp(path, m->mnt_dir, length) == 0 && (length == 1 || path[length] == '\0' || path[length] == '/') && length >= best) {
            best = length;
            snprintf(type, sizeof type, "%s", m->mnt_type);
        }
    }
    if (mounts)
        endmntent(mounts);
    copy_name(fs_name, fs_name_size, type);
    return 1;
}

/*
 * GetSystemFirmwareTable for 'RSMB': the raw SMBIOS table behind its 8-byte header (calling
 * method, major and minor version, DMI revision, table length). Returns the size needed when the
 * buffer is too small, and 0 where the machine shows no table.
 */
static long read_file(const char *path, unsigned char *buffer, long size)
{
    FILE *f = fopen(path, "rb");
    if (!f)
        return -1;
    long total = 0;
    size_t n;
    unsigned char chunk[4096];
    while ((n = fread(chunk, 1, sizeof chunk, f)) > 0) {
        if (buffer && total + (long)n <= size)
            memcpy(buffer + total, chunk, n);
        total += (long)n;
    }
    fclose(f);
    return total;
}

uint32_t GetSystemFirmwareTable(uint32_t provider, uint32_t id, unsigned char *buffer, uint32_t size)
{
    unsigned char entry[32];
    (void)id;
    if (provider != RSMB)
        return 0;
    long entry_length = read_file("/sys/firmware/dmi/tables/smbios_entry_point", entry, sizeof entry);
    long table_length = read_file("/sys/firmware/dmi/tables/DMI", NULL, 0);
    if (entry_length < 10 || table_length <= 0)
        return 0;

    uint32_t needed = 8 + (uint32_t)table_length;
    if (!buffer || size < needed)
        return needed;

    int smbios3 = memcmp(entry, "_SM3_", 5) == 0;
    buffer[0] = 0;
    buffer[1] = smbios3 ? entry[7] : entry[6];
    buffer[2] = smbios3 ? entry[8] : entry[7];
    buffer[3] = smbios3 ? entry[9] : 0;
    uint32_t length = (uint32_t)table_length;
    memcpy(buffer + 4, &length, 4);
    if (read_file("/sys/firmware/dmi/tables/DMI", buffer + 8, table_length) != table_length)
        return 0;
    return needed;
}
