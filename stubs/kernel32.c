/* Stand-in for Windows' kernel32 on Linux: only the two INI-file calls that cls_INIDatei
   declares. Mono loads it as libkernel32.so for Lib "kernel32" and passes strings as UTF-8. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <errno.h>

/* Where a section and key stand, as offsets into the file's text, -1 where missing:
   sec the header line, last the end of the section's last non-blank line, end the next header;
   line and next the key's line and the line after it, val and vend its trimmed value. */
typedef struct { long sec, last, end, line, next, val, vend; } Spot;

static char *load(const char *file)
{
  FILE *f = fopen(file, "rb");
  if (!f) return NULL;
  fseek(f, 0, SEEK_END);
  long n = ftell(f);
  rewind(f);
  char *s = malloc(n + 1);
  s[fread(s, 1, n, f)] = 0;
  fclose(f);
  return s;
}

static void trim(const char **b, const char **e)
{
  while (*b < *e && isspace((unsigned char)**b)) (*b)++;
  while (*e > *b && isspace((unsigned char)(*e)[-1])) (*e)--;
}

/* Names match trimmed and without regard to case. */
static int same(const char *b, const char *e, const char *name)
{
  if (!name) return 0;
  const char *nb = name, *ne = name + strlen(name);
  trim(&nb, &ne);
  return e - b == ne - nb && strncasecmp(b, nb, e - b) == 0;
}

static Spot find(const char *s, const char *section, const char *key)
{
  Spot p = {-1, -1, -1, -1, -1, -1, -1};
  for (const char *l = s; *l; ) {
    const char *e = strchr(l, '\n'), *next = e ? e + 1 : l + strlen(l);
    const char *b = l, *t = e ? e : next;
    trim(&b, &t);
    if (*b == '[') {
      if (p.sec >= 0) { p.end = l - s; return p; }
      const char *nb = b + 1, *ne = memchr(nb, ']', t - nb);
      if (!ne) ne = t;
      trim(&nb, &ne);
      if (same(nb, ne, section)) p.sec = l - s, p.last = next - s;
    } else if (p.sec >= 0 && b < t) {
      p.last = next - s;
      const char *q = memchr(b, '=', t - b);
      if (q && p.line < 0) {
        const char *kb = b, *ke = q, *vb = q + 1, *ve = t;
        trim(&kb, &ke);
        trim(&vb, &ve);
        if (same(kb, ke, key)) p.line = l - s, p.next = next - s, p.val = vb - s, p.vend = ve - s;
      }
    }
    l = next;
  }
  if (p.sec >= 0) p.end = strlen(s);
  return p;
}

/* Mono copies each string of a Declare back from as many bytes as it has characters, which
   cuts a UTF-8 character in two and throws: keep those bytes whole characters. */
static void fit(char *s)
{
  long n = 0;
  for (char *c = s; c && *c; c++) n += (*c & 0xC0) != 0x80;
  for (long i = 0; i < n; i++) if (s[i] & 0x80) s[i] = '?';
}

/* Copies the value, or the default, into buffer: at most size-1 bytes and a NUL, no UTF-8
   character cut in two. Returns the characters copied. */
int GetPrivateProfileStringA(char *section, char *key, char *def,
                             char *buffer, int size, const char *file)
{
  if (size < 1) return 0;
  char *s = load(file);
  const char *v = def ? def : "";
  long n = strlen(v), chars = 0;
  Spot p = find(s ? s : "", section, key);
  if (p.line >= 0) v = s + p.val, n = p.vend - p.val;
  long len = n < size - 1 ? n : size - 1;
  while (len > 0 && len < n && (v[len] & 0xC0) == 0x80) len--;
  for (long i = 0; i < len; i++) chars += (v[i] & 0xC0) != 0x80;
  memcpy(buffer, v, len);
  buffer[len] = 0;
  free(s);
  fit(section), fit(key), fit(def);
  return chars;
}

/* kernel32 leaves a Windows error code, which Mono reads from errno: access denied is 5 there. */
static int fail(void)
{
  if (errno == EACCES || errno == EPERM) errno = 5;
  return 0;
}

/* Sets key=value in its section, adding key or section where missing; a NULL value removes
   the key's line, a NULL key the whole section. Other lines stay. Nonzero on success. */
int WritePrivateProfileStringA(char *section, char *key, char *value,
                               const char *file)
{
  char *s = load(file);
  if (!s) return fail();
  Spot p = find(s, section, key);
  long cut = strlen(s), resume = cut;
  char *text = calloc(1, strlen(section) + (key ? strlen(key) : 0) + (value ? strlen(value) : 0) + 6);
  if (!key) {
    if (p.sec >= 0) cut = p.sec, resume = p.end;
  } else if (p.line >= 0) cut = p.line, resume = p.next;
  else if (value && p.sec >= 0) cut = resume = p.last;
  else if (value) sprintf(text, "[%s]\n", section);
  if (key && value) sprintf(text + strlen(text), "%s=%s\n", key, value);
  FILE *f = fopen(file, "wb");
  int ok = f != NULL;
  if (ok) {
    fwrite(s, 1, cut, f);
    if (cut > 0 && s[cut - 1] != '\n' && *text) fputc('\n', f);
    fputs(text, f);
    fputs(s + resume, f);
    ok = fclose(f) == 0;
  }
  free(text);
  free(s);
  fit(section), fit(key), fit(value);
  return ok ? 1 : fail();
}
