/* Stand-in for the three profile (INI file) functions of Windows' KERNEL32.DLL that
 * AppendMaterialLibraryForm calls: GetPrivateProfileString, WritePrivateProfileString and
 * GetPrivateProfileSection. Mono sends the form's KERNEL32.DLL calls here (dllmap in
 * App.config). The INI file work is done by GLib's GKeyFile on the real file. Strings arrive
 * as UTF-8, and a backslash in the file's path is a separator, as on Windows. */
#include <glib.h>
#include <string.h>

static GKeyFile *load(const char *file, char **path, GError **error)
{
    GKeyFile *keys = g_key_file_new();
    *path = g_strdelimit(g_strdup(file), "\\", '/');
    g_key_file_load_from_file(keys, *path, G_KEY_FILE_KEEP_COMMENTS, error);
    return keys;
}

/* Copies text into a buffer of size bytes, cut at a character boundary when it does not fit. */
static int copy_cut(char *buffer, const char *text, int size)
{
    int length = strlen(text);
    if (length > size - 1) {
        length = size - 1;
        while (length > 0 && (text[length] & 0xC0) == 0x80)
            length--;
    }
    memcpy(buffer, text, length);
    buffer[length] = '\0';
    return length;
}

int GetPrivateProfileString(const char *section, const char *key, const char *fallback,
                            char *buffer, int size, const char *file)
{
    char *path;
    GKeyFile *keys = load(file, &path, NULL);
    char *value = g_key_file_get_value(keys, section, key, NULL);
    int length = copy_cut(buffer, value ? value : fallback ? fallback : "", size);
    g_free(value);
    g_free(path);
    g_key_file_free(keys);
    return length;
}

/* Adds the section or the file when missing; a file that exists but can't be read stays as it is. */
int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    char *path;
    GError *error = NULL;
    GKeyFile *keys = load(file, &path, &error);
    int done = 0;
    if (!error || g_error_matches(error, G_FILE_ERROR, G_FILE_ERROR_NOENT)) {
        g_key_file_set_value(keys, section, key, value);
        done = g_key_file_save_to_file(keys, path, NULL);
    }
    g_clear_error(&error);
    g_free(path);
    g_key_file_free(keys);
    return done;
}

/* Fills the buffer with key=value NUL ... NUL NUL, as many entries as fit. */
int GetPrivateProfileSection(const char *section, char *buffer, int size, const char *file)
{
    char *path;
    GKeyFile *keys = load(file, &path, NULL);
    char **names = g_key_file_get_keys(keys, section, NULL, NULL);
    int length = 0;
    for (char **name = names; name && *name; name++) {
        char *value = g_key_file_get_value(keys, section, *name, NULL);
        char *entry = g_strconcat(*name, "=", value, NULL);
        int entryLength = strlen(entry) + 1;
        gboolean fits = length + entryLength < size;
        if (fits) {
            memcpy(buffer + length, entry, entryLength);
            length += entryLength;
        }
        g_free(entry);
        g_free(value);
        if (!fits)
            break;
    }
    buffer[length] = '\0';
    g_strfreev(names);
    g_free(path);
    g_key_file_free(keys);
    return length;
}
