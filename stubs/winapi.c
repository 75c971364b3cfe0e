/*
 * Stand-in for the Windows API calls that DataNetwork makes (KERNEL32 and user32), used only off
 * Windows: App.config maps both DLLs to this library with Mono's dllmap, os="!windows".
 * - The INI calls (GetPrivateProfileString, WritePrivateProfileString) do the real work on the file.
 * - RegisterHotKey and UnregisterHotKey keep the table that Windows keeps; no key is ever delivered.
 * - The hook calls keep and remove hooks by handle; no input ever reaches them.
 * - SetForegroundWindow has no window system to ask and always refuses.
 * Delivering input and choosing the foreground window are the OS's part and are not rebuilt here.
 */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define ERROR_HOTKEY_ALREADY_REGISTERED 1409
#define ERROR_HOTKEY_NOT_REGISTERED 1419

/* ---- INI files ---- */

/* A "\" in a path is a folder separator, as on Windows. */
static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *read_file(const char *path)
{
    char *unixPath = unix_path(path), *text = NULL;
    FILE *f = fopen(unixPath, "rb");
    free(unixPath);
    if (f) {
        long n;
        fseek(f, 0, SEEK_END);
        n = ftell(f);
        fseek(f, 0, SEEK_SET);
        text = calloc(1, n + 1);
        if (fread(text, 1, n, f) != (size_t)n) { free(text); text = NULL; }
        fclose(f);
    }
    return text;
}

/* Bounds of the line starting at s: its text without trailing CR LF, and where the next line starts. */
static const char *line_end(const char *s, const char **next)
{
    const char *e = strchr(s, '\n');
    *next = e ? e + 1 : s + strlen(s);
    if (!e) e = s + strlen(s);
    if (e > s && e[-1] == '\r') e--;
    return e;
}

static void trim(const char **b, const char **e)
{
    while (*b < *e && (**b == ' ' || **b == '\t')) (*b)++;
    while (*e > *b && ((*e)[-1] == ' ' || (*e)[-1] == '\t')) (*e)--;
}

static int same(const char *b, const char *e, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(e - b) == n && strncasecmp(b, name, n) == 0;
}

/* Is the line [b, e) the header of section app? Sets *header when it is any section header. */
static int is_section(const char *b, const char *e, const char *app, int *header)
{
    const char *close;
    trim(&b, &e);
    *header = 0;
    if (b == e || *b != '[') return 0;
    for (close = b + 1; close < e && *close != ']'; close++);
    if (close == e) return 0;
    *header = 1;
    b++;
    trim(&b, &close);
    return same(b, close, app);
}

/* Is the line [b, e) the key? Sets the value's bounds when it is. */
static int is_key(const char *b, const char *e, const char *key, const char **vb, const char **ve)
{
    const char *eq = memchr(b, '=', e - b), *ke;
    if (!eq) return 0;
    ke = eq;
    trim(&b, &ke);
    if (!same(b, ke, key)) return 0;
    *vb = eq + 1;
    *ve = e;
    trim(vb, ve);
    return 1;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    char *text = read_file(file);
    const char *s, *next, *vb = def ? def : "", *ve = vb + strlen(vb);
    int inSection = 0, header, n, pos = 0;
    if (size <= 0) { free(text); return 0; }
    for (s = text; s && *s; s = next) {
        const char *e = line_end(s, &next), *v1, *v2;
        int match = is_section(s, e, app, &header);
        if (header) { inSection = match; continue; }
        if (!inSection || *s == ';') continue;
        if (!key) { /* no key: the section's key names, each ended by NUL, as Windows lists them */
            const char *eq = memchr(s, '=', e - s), *kb = s;
            if (!eq || pos >= size - 2) continue;
            trim(&kb, &eq);
            n = (int)(eq - kb);
            if (n > size - 2 - pos) n = size - 2 - pos;
            memcpy(ret + pos, kb, n);
            pos += n;
            ret[pos++] = '\0';
        } else if (is_key(s, e, key, &v1, &v2)) { vb = v1; ve = v2; break; }
    }
    if (!key) {
        ret[pos] = '\0';
        if (pos + 1 < size) ret[pos + 1] = '\0';
        free(text);
        return pos;
    }
    n = (int)(ve - vb);
    if (n > size - 1) n = size - 1;
    memcpy(ret, vb, n);
    ret[n] = '\0';
    free(text);
    return n;
}

/* Writes the key: replaces its line in place, else adds it at the end of its section, else adds the
   section at the end of the file. A NULL value deletes the key. Every other line stays as it was. */
int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file)
{
    char *text = read_file(file), *unixPath;
    const char *s, *next, *eol = "\r\n", *cut = NULL, *resume = NULL, *insertAt = NULL;
    int inSection = 0, found = 0, header, ok;
    FILE *f;
    if (!app || !key) { free(text); return 0; }
    if (!text) text = calloc(1, 1);
    if (strstr(text, "\n") && !strstr(text, "\r\n")) eol = "\n";
    for (s = text; *s; s = next) {
        const char *e = line_end(s, &next), *vb, *ve;
        int match = is_section(s, e, app, &header);
        if (header) {
            if (inSection) break;
            if (match) { inSection = found = 1; insertAt = next; }
            continue;
        }
        if (!inSection) continue;
        if (is_key(s, e, key, &vb, &ve)) { cut = s; resume = next; break; }
        {
            const char *b = s, *te = e;
            trim(&b, &te);
            if (b != te) insertAt = next;
        }
    }
    if (!cut) {
        if (!value) { free(text); return 1; }
        cut = resume = found ? insertAt : text + strlen(text);
    }
    unixPath = unix_path(file);
    f = fopen(unixPath, "wb");
    free(unixPath);
    if (!f) { free(text); return 0; }
    fwrite(text, 1, cut - text, f);
    if (cut > text && cut[-1] != '\n') fputs(eol, f);
    if (!found) fprintf(f, "[%s]%s", app, eol);
    if (value) fprintf(f, "%s=%s%s", key, value, eol);
    fputs(resume, f);
    ok = fclose(f) == 0;
    free(text);
    return ok;
}

/* ---- Hotkeys ---- */

#define MOD_NOREPEAT 0x4000
#define MAX_HOTKEYS 256

static struct { void *hwnd; int id; unsigned mod, vk, used; } hotkeys[MAX_HOTKEYS];

int RegisterHotKey(void *hwnd, int id, unsigned mod, unsigned vk)
{
    int i, slot = -1;
    mod &= ~MOD_NOREPEAT;
    for (i = 0; i < MAX_HOTKEYS; i++) {
        if (!hotkeys[i].used) { if (slot < 0) slot = i; continue; }
        if ((hotkeys[i].mod == mod && hotkeys[i].vk == vk) ||
            (hotkeys[i].hwnd == hwnd && hotkeys[i].id == id)) {
            errno = ERROR_HOTKEY_ALREADY_REGISTERED;
            return 0;
        }
    }
    if (slot < 0) return 0;
    hotkeys[slot].hwnd = hwnd;
    hotkeys[slot].id = id;
    hotkeys[slot].mod = mod;
    hotkeys[slot].vk = vk;
    hotkeys[slot].used = 1;
    return 1;
}

int UnregisterHotKey(void *hwnd, int id)
{
    int i;
    for (i = 0; i < MAX_HOTKEYS; i++)
        if (hotkeys[i].used && hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) {
            hotkeys[i].used = 0;
            return 1;
        }
    errno = ERROR_HOTKEY_NOT_REGISTERED;
    return 0;
}

/* ---- Hooks and the foreground window ---- */

#define MAX_HOOKS 64

static intptr_t hooks[MAX_HOOKS];
static intptr_t lastHook;

void *SetWindowsHookEx(int idHook, void *proc, void *module, unsigned threadId)
{
    int i;
    for (i = 0; i < MAX_HOOKS; i++)
        if (!hooks[i]) { hooks[i] = ++lastHook; return (void *)hooks[i]; }
    return NULL;
}

int UnhookWindowsHookEx(void *hook)
{
    int i;
    for (i = 0; i < MAX_HOOKS; i++)
        if (hooks[i] && hooks[i] == (intptr_t)hook) { hooks[i] = 0; return 1; }
    return 0;
}

intptr_t CallNextHookEx(void *hook, int code, uintptr_t wParam, intptr_t lParam)
{
    return 0;
}

int SetForegroundWindow(void *hwnd)
{
    return 0;
}
