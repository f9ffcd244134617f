/*
 * STAND-IN, not the real thing: a native replacement for fenvalix3fpi.dll, the fiscal printer's
 * Windows DLL, and for the printer behind it, neither of which can be had here. Built with gcc
 * into libfenvalix3fpi.so, which Mono loads for "fenvalix3fpi.dll" when it sits beside the
 * calling assembly (see fenvalix3fpi.targets).
 *
 * Part 1, the DLL's message side: the members that FenvalixComClass calls. It builds a message,
 * frames it as STX + message + ETX, hands it to the printer and keeps the reply.
 * Part 2, a plain stand-in for the printer: it answers each command with ACK and a reply, or with
 * NAK, from a small state kept in memory for the life of the process.
 *
 * Settings, read when used: FENVALIX3FPI_PORT (the printer's port number, default 1),
 * FENVALIX3FPI_TRACE (a file to which each frame sent, "> ", and received, "< ", is appended),
 * FENVALIX3FPI_MODEL (the model that "!" reports), FENVALIX3FPI_VCOM (the network device's model
 * code, default "3") and FENVALIX3FPI_SIGNAL (the signal quality that &HB1 reports, default 70).
 */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

#define STX 0x02
#define ETX 0x03
#define ACK 0x06
#define NAK 0x15
#define ESC 0x1B
#define FS 0x1C

#define ERR_NO_PRINTER 0x2001u  /* OpenSerialPort: no printer on that port */
#define ERR_PORT_CLOSED 0x2002u /* the port is not open: nothing was sent */
#define REFUSED 21u             /* the printer refused the command (NAK) */

static uint32_t printer(const unsigned char *m, size_t n, char *reply);

/* ---------------------------------------------------------------------------------------------
 * Part 1: the DLL's message side
 * ------------------------------------------------------------------------------------------- */

static int port_open;
static unsigned char message[8192];
static size_t message_len;
static unsigned char frame[8192]; /* the received frame: ACK + STX + reply + ETX, or NAK */
static size_t frame_len;
static uint32_t last_error = ERR_PORT_CLOSED;

static const char *setting(const char *name, const char *fallback)
{
    const char *value = getenv(name);
    return value && *value ? value : fallback;
}

static void trace(const char *direction, const unsigned char *bytes, size_t n)
{
    static const char *names[32] = {[STX] = "STX", [ETX] = "ETX", [ACK] = "ACK", [NAK] = "NAK",
                                    [ESC] = "ESC", [FS] = "FS"};
    const char *path = getenv("FENVALIX3FPI_TRACE");
    FILE *file;
    if (!path || !*path || !(file = fopen(path, "a")))
        return;
    fputs(direction, file);
    for (size_t i = 0; i < n; i++) {
        if (bytes[i] < 32 && names[bytes[i]])
            fprintf(file, "<%s>", names[bytes[i]]);
        else if (bytes[i] < 0x20 || bytes[i] > 0x7E)
            fprintf(file, "<x%02X>", bytes[i]);
        else
            fputc(bytes[i], file);
    }
    fputc('\n', file);
    fclose(file);
}

/* Unicode code points of bytes 0x80 to 0x9F in code page 1252; 0 where the byte is unused. */
static const uint16_t cp1252_high[32] = {
    0x20AC, 0, 0x201A, 0x0192, 0x201E, 0x2026, 0x2020, 0x2021, 0x02C6, 0x2030, 0x0160,
    0x2039, 0x0152, 0, 0x017D, 0, 0, 0x2018, 0x2019, 0x201C, 0x201D, 0x2022,
    0x2013, 0x2014, 0x02DC, 0x2122, 0x0161, 0x203A, 0x0153, 0, 0x017E, 0x0178};

/* Mono hands a string over in UTF-8; this gives the code page 1252 bytes that the DLL gets on
 * Windows, '?' for a character that code page lacks. Returns their count. */
static size_t to_cp1252(const char *text, unsigned char *out)
{
    const unsigned char *s = (const unsigned char *)text;
    size_t n = 0;
    while (*s) {
        uint32_t c = *s++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more)
            c &= 0x3F >> more;
        for (; more && (*s & 0xC0) == 0x80; more--)
            c = (c << 6) | (*s++ & 0x3F);
        if (c >= 0x80 && c < 0xA0)
            c = '?';
        for (int i = 0; c > 0xFF && i < 32; i++)
            if (cp1252_high[i] == c)
                c = 0x80 + i;
        out[n++] = c > 0xFF ? '?' : (unsigned char)c;
    }
    return n;
}

/* Writes the string back as single bytes, '?' for a character outside ASCII: Mono reads back as
 * many bytes as the string had characters, and must not split a character. */
static void write_back(char *text, const unsigned char *bytes, size_t n)
{
    size_t length = strlen(text);
    for (size_t i = 0; i < n; i++)
        text[i] = bytes[i] < 0x80 ? (char)bytes[i] : '?';
    if (n < length)
        text[n] = 0;
}

void GetApiVersion(char *version)
{
    const char *text = "fenvalix3fpi stand-in 1.0";
    size_t n = strlen(text), room = version ? strlen(version) : 0;
    memcpy(version, text, n < room ? n : room);
}

uint32_t OpenSerialPort(uint16_t port, uint32_t baud_rate)
{
    (void)baud_rate;
    if (port != atoi(setting("FENVALIX3FPI_PORT", "1")))
        return ERR_NO_PRINTER;
    port_open = 1;
    return 0;
}

uint32_t CloseSerialPort(void)
{
    port_open = 0;
    return 0;
}

void NewMessage(void)
{
    message_len = 0;
}

uint32_t AddMessageField(char *field, uint32_t length)
{
    if (!field)
        return 0;
    unsigned char *bytes = malloc(strlen(field) + 1);
    size_t n = to_cp1252(field, bytes), take = length < n ? length : n;
    if (message_len + take <= sizeof message) {
        memcpy(message + message_len, bytes, take);
        message_len += take;
    }
    write_back(field, bytes, n);
    free(bytes);
    return 0;
}

uint32_t AddFieldSeparator(void)
{
    if (message_len < sizeof message)
        message[message_len++] = FS;
    return 0;
}

uint32_t SendSerialMessage(int timeout)
{
    static unsigned char sent[sizeof message + 2];
    static char reply[sizeof frame - 3];
    (void)timeout;
    frame_len = 0;
    if (!port_open)
        return last_error = ERR_PORT_CLOSED;
    sent[0] = STX;
    memcpy(sent + 1, message, message_len);
    sent[message_len + 1] = ETX;
    trace("> ", sent, message_len + 2);

    reply[0] = 0;
    last_error = printer(message, message_len, reply);
    if (last_error) {
        frame[frame_len++] = NAK;
    } else {
        size_t n = strlen(reply);
        frame[frame_len++] = ACK;
        frame[frame_len++] = STX;
        memcpy(frame + frame_len, reply, n);
        frame_len += n;
        frame[frame_len++] = ETX;
    }
    trace("< ", frame, frame_len);
    return 0;
}

uint32_t GetCommunicationState(void)
{
    return 0; /* the exchange is over by the time SendSerialMessage returns */
}

uint32_t GetLastCommError(void)
{
    return last_error;
}

/* The reply's data: what stands between STX and ETX; empty after a NAK. */
static const unsigned char *reply_data(size_t *n)
{
    *n = frame_len > 3 ? frame_len - 3 : 0;
    return frame + 2;
}

uint32_t GetResponseField(unsigned char *buffer, uint32_t *length, uint32_t index)
{
    size_t n, start = 0;
    const unsigned char *data = reply_data(&n);
    *length = 0;
    for (uint32_t field = 1; start <= n && field <= index; field++) {
        size_t end = start;
        while (end < n && data[end] != FS)
            end++;
        if (field == index) {
            memcpy(buffer, data + start, end - start);
            *length = (uint32_t)(end - start);
        }
        start = end + 1;
    }
    return 0;
}

uint32_t GetResponseBytes(unsigned char *buffer, uint32_t index, uint32_t count)
{
    size_t n;
    const unsigned char *data = reply_data(&n);
    if (index >= 1 && index <= n)
        memcpy(buffer, data + index - 1, count < n - index + 1 ? count : n - index + 1);
    return 0;
}

uint32_t GetReceivedFrame(unsigned char *buffer, uint32_t *length)
{
    memcpy(buffer, frame, frame_len);
    *length = (uint32_t)frame_len;
    return 0;
}

/* There is no registry here: a framework version is there when Mono's folder for it, or its
 * "-api" folder, exists. */
int CheckRegistryKeyExistance(char *version)
{
    unsigned char bytes[256];
    char path[320];
    struct stat info;
    if (!version || strlen(version) >= sizeof bytes)
        return 0;
    size_t n = to_cp1252(version, bytes);
    write_back(version, bytes, n);
    bytes[n] = 0;
    const char *number = (const char *)bytes + (bytes[0] == 'v' || bytes[0] == 'V');
    if (!*number)
        return 0;
    snprintf(path, sizeof path, "/usr/lib/mono/%s", number);
    if (stat(path, &info) == 0)
        return 1;
    snprintf(path, sizeof path, "/usr/lib/mono/%s-api", number);
    return stat(path, &info) == 0;
}

void CharSubstitution(char *in, char *out)
{
    /* Plain letters for code page 1252 bytes 0xC0 to 0xFF; '?' where there is none. */
    static const char plain[] = "AAAAAA?CEEEEIIIIDNOOOOO?OUUUUY??aaaaaa?ceeeeiiiidnooooo?ouuuuy?y";
    if (!in)
        return;
    unsigned char *bytes = malloc(strlen(in) + 1);
    size_t n = to_cp1252(in, bytes), room = out ? strlen(out) : 0;
    for (size_t i = 0; i < n && i < room; i++)
        out[i] = bytes[i] >= 0xC0 ? plain[bytes[i] - 0xC0]
                 : bytes[i] < 0x20 || bytes[i] > 0x7E ? '?'
                                                      : (char)bytes[i];
    write_back(in, bytes, n);
    free(bytes);
}

/* ---------------------------------------------------------------------------------------------
 * Part 2: a plain stand-in for the fiscal printer
 * ------------------------------------------------------------------------------------------- */

#define TAXES 5 /* E, G, R, A, P: tax codes "0" to "4" */

static const long long rates[TAXES] = {0, 1600, 800, 3100, 0}; /* hundredths of a percent */
static const long long igtf_rate = 300;
static const char *serial = "ZZA0000001";
static const char *rif = "J123456789";

struct totals {
    long long sale[TAXES], returned[TAXES], discount[TAXES];
};

struct day {
    struct totals totals;
    uint32_t invoices, notes, non_fiscal, cancelled_invoices, cancelled_notes;
    char closed[13]; /* the Z's date and time */
};

static enum { NO_DOCUMENT, FISCAL, NON_FISCAL } document;
static char document_type; /* 'I' invoice, 'C' credit note */
static uint32_t document_number, items;
static struct totals open_totals;
static struct day today, zs[1000];
static uint32_t z_count;
static uint32_t last_invoice, last_note, last_non_fiscal, cancelled_invoice, cancelled_note;
static char last_invoice_time[13] = "000000000000";
static struct {
    char type;
    uint32_t number;
} issued[10000];
static size_t issued_count;
static uint32_t last_code;
static char header[8][129], tail[8][129], date_set[13];
static long long rate;
static char ssid[129], url[3][257];
static int network_set;

static void now(char *out)
{
    time_t t = time(NULL);
    if (*date_set)
        strcpy(out, date_set);
    else
        strftime(out, 13, "%d%m%Y%H%M", localtime(&t));
}

/* n bytes of digits, read as a number; -1 when one of them is not a digit. */
static long long digits(const unsigned char *s, size_t n)
{
    long long value = 0;
    if (!n)
        return -1;
    for (size_t i = 0; i < n; i++) {
        if (s[i] < '0' || s[i] > '9')
            return -1;
        value = value * 10 + (s[i] - '0');
    }
    return value;
}

/* A date DDMMYYYY, given as YYYYMMDD so that dates compare in order; -1 when it isn't real. */
static long long real_date(const unsigned char *s)
{
    static const int days[12] = {31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31};
    long long d = digits(s, 2), m = digits(s + 2, 2), y = digits(s + 4, 4);
    int leap = (y % 4 == 0 && y % 100 != 0) || y % 400 == 0;
    if (d < 1 || m < 1 || m > 12 || y < 1 || d > days[m - 1] || (m == 2 && d == 29 && !leap))
        return -1;
    return y * 10000 + m * 100 + d;
}

static long long net(const struct totals *t, int tax)
{
    return t->sale[tax] - t->returned[tax] - t->discount[tax];
}

static long long tax_of(long long amount, int tax)
{
    return (amount * rates[tax] + 5000) / 10000;
}

static long long subtotal(void)
{
    long long sum = 0;
    for (int tax = 0; tax < TAXES; tax++)
        sum += net(&open_totals, tax);
    return sum;
}

/* Appends printf-style text to a reply. */
__attribute__((format(printf, 2, 3))) static void add(char *reply, const char *format, ...)
{
    va_list args;
    size_t n = strlen(reply);
    va_start(args, format);
    vsnprintf(reply + n, 8000 - n, format, args);
    va_end(args);
}

/* The bases of E, G, R, A and the taxes of G, R, A of one bucket, each followed by "*". */
static void add_bucket(char *reply, const long long *bucket)
{
    add(reply, "%lld*%lld*%lld*%lld*%lld*%lld*%lld*", bucket[0], bucket[1], bucket[2], bucket[3],
        tax_of(bucket[1], 1), tax_of(bucket[2], 2), tax_of(bucket[3], 3));
}

/* "Y1" and "Y4": the layout that ObtenerReporteMf cuts. */
static void report_mf(char *reply, const struct day *d, uint32_t z, const char *closed)
{
    char time_now[13];
    now(time_now);
    add(reply, "%u*%s", z, closed);
    for (int tax = 0; tax < 4; tax++)
        add(reply, "%lld*", d->totals.sale[tax]);
    for (int tax = 0; tax < 4; tax++)
        add(reply, "%lld*", d->totals.returned[tax]);
    for (int tax = 0; tax < 4; tax++)
        add(reply, "%lld*", d->totals.discount[tax]);
    add(reply, "%lld*%lld*%lld*%u*%s%u*%u*2Bs.%s%s0*0*0*0*%lld*0*0*0*0", rates[1], rates[2],
        rates[3], last_invoice, last_invoice_time, d->invoices, d->notes, serial, time_now,
        igtf_rate);
}

/* "Y6" and "Y8": the "*" layout that ObtenerReporteMf2 splits; Y8 has 14 more fields. */
static void report_mf2(char *reply, const struct day *d, uint32_t z, const char *closed, int y8)
{
    char time_now[13];
    now(time_now);
    add(reply, "%u*%s*", z, closed);
    add_bucket(reply, d->totals.sale);
    add_bucket(reply, d->totals.returned);
    add_bucket(reply, d->totals.discount);
    for (int i = 0; y8 && i < 14; i++)
        add(reply, "0*");
    add(reply, "%lld*%lld*%lld*%u*%s*%u*%u*%u*000000000000*%u*%u*%u*%u*000000000000*%u*%u*0*0*"
               "000000000000*%s*%s*0*0*0*0*%lld*0*0*0*0",
        rates[1], rates[2], rates[3], last_invoice, last_invoice_time, d->invoices, d->non_fiscal,
        last_non_fiscal, d->cancelled_invoices, cancelled_invoice, d->notes, last_note,
        d->cancelled_notes, cancelled_note, serial, time_now, igtf_rate);
}

/* "Y7": the transaction layout that ObtenerReporteMt splits. */
static void report_mt(char *reply)
{
    char time_now[13];
    now(time_now);
    add_bucket(reply, today.totals.sale);
    add_bucket(reply, today.totals.returned);
    add_bucket(reply, today.totals.discount);
    add(reply, "%u*%u*%s%u*%u*%u*%u*%u*%u*%s%s0*0*0*%lld*0*0*0*0", today.invoices, last_invoice,
        last_invoice_time, today.non_fiscal, last_non_fiscal, today.cancelled_invoices,
        cancelled_invoice, today.notes, last_note, serial, time_now, igtf_rate);
}

/* "Y0": the fixed widths that ObtenerReporteInformativo cuts. */
static void report_informative(char *reply)
{
    char time_now[13];
    now(time_now);
    add(reply, "%-10s%-15s%lld*%lld*%lld*2%-10sBs.1%s%s*%lld", "HACIENDA", rif, rates[2],
        rates[1], rates[3], "BOLIVARES", serial, time_now, igtf_rate);
}

static int is_issued(char type, uint32_t number)
{
    for (size_t i = 0; i < issued_count; i++)
        if (issued[i].type == type && issued[i].number == number)
            return 1;
    return 0;
}

static void issue(char type, uint32_t number)
{
    if (issued_count < sizeof issued / sizeof issued[0]) {
        issued[issued_count].type = type;
        issued[issued_count++].number = number;
    }
}

/* Copies the FS-separated field index (1-based) of what follows a command into out. */
static void message_field(const unsigned char *m, size_t n, int index, char *out, size_t room)
{
    size_t start = 0, end;
    *out = 0;
    for (int field = 0; start < n; field++, start = end + 1) {
        for (end = start; end < n && m[end] != FS; end++)
            ;
        if (field == index) {
            size_t length = end - start < room - 1 ? end - start : room - 1;
            memcpy(out, m + start, length);
            out[length] = 0;
            return;
        }
    }
}

static const char *vcom_code(void)
{
    return setting("FENVALIX3FPI_VCOM", "3");
}

/* A sale, discount or return: command, type, 20 description bytes, amount, tax code last. */
static uint32_t item(const unsigned char *m, size_t n, int width, long long *bucket, int sale)
{
    int tax = n ? m[n - 1] - '0' : -1;
    long long amount = n > (size_t)width + 1 ? digits(m + n - 1 - width, width) : -1;
    if (document != FISCAL || tax < 0 || tax >= TAXES || amount < 0)
        return REFUSED;
    bucket[tax] += amount;
    items += sale;
    return 0;
}

/* Discount "\" or surcharge "~" on the subtotal: 20 description bytes, then E, G, R, A[, P]. */
static uint32_t adjust(const unsigned char *m, size_t n, long long *bucket)
{
    long long amounts[TAXES] = {0};
    int count = n > 21 ? (int)((n - 21) / 12) : 0;
    if (document != FISCAL || count < 4 || count > TAXES)
        return REFUSED;
    for (int tax = 0; tax < count; tax++)
        if ((amounts[tax] = digits(m + 21 + 12 * tax, 12)) < 0)
            return REFUSED;
    for (int tax = 0; tax < count; tax++)
        bucket[tax] += amounts[tax];
    return 0;
}

static uint32_t command(const unsigned char *m, size_t n, char *reply)
{
    char text[257];
    long long value;
    unsigned char c = n ? m[0] : 0, c2 = n > 1 ? m[1] : 0;
    const struct totals *t = &open_totals;

    if (c == 0xC4 && c2 == 'T') {
        value = n > 2 ? digits(m + 2, n - 2) : -1;
        if (value < 0)
            return REFUSED;
        add(reply, "%lld\x1c%lld\x1c%lld\x1c%lld\x1c%lld\x1c%lld\x1c%lld\x1c%lld\x1c%u\x1c%lld\x1c%lld",
            subtotal(), net(t, 0), net(t, 1), tax_of(net(t, 1), 1), net(t, 2), tax_of(net(t, 2), 2),
            net(t, 3), tax_of(net(t, 3), 3), items, net(t, 4), (value * igtf_rate + 5000) / 10000);
        return 0;
    }
    switch (c) {
    case '_':
        add(reply, "@@@@@@%c@", "012"[document]);
        return 0;
    case 'e':
        add(reply, "00");
        return 0;
    case 'c':
        add(reply, "V1.00");
        return 0;
    case '!':
        add(reply, "058\x1c" "01\x1c" "05\x1c" "FENVALIX\x1c%s\x1c" "40\x1c" "2000\x1c" "1000\x1c"
                   "1990\x1c" "990", setting("FENVALIX3FPI_MODEL", "FENVALIX-300FP"));
        return 0;
    case '"':
        add(reply, "%s\x1cPRN0000001\x1cKIT0000001\x1cMAQ0000001\x1cMF00000001", serial);
        return 0;
    case 'J':
        add(reply, "40");
        return 0;
    case 'g':
        add(reply, "%-10s%-16s0001050%s", serial, rif, "8GB");
        return 0;
    case '&':
        add(reply, "GARTARIO C.A.\x1c" "CARACAS\x1c%s\x1c%lld\x1c%lld\x1c%lld", rif, rates[1],
            rates[2], rates[3]);
        return 0;
    case 'C':
        if (n != 13 || real_date(m + 1) < 0 || digits(m + 9, 2) > 23 || digits(m + 11, 2) > 59 ||
            digits(m + 9, 4) < 0)
            return REFUSED;
        memcpy(date_set, m + 1, 12);
        return 0;
    case 'f':
        now(reply);
        return 0;
    case 'F': /* "F" + line + "1" header or "0" tail + text */
        if (n < 3 || c2 < '1' || c2 > '8' || (m[2] != '0' && m[2] != '1'))
            return REFUSED;
        {
            char *line = m[2] == '1' ? header[c2 - '1'] : tail[c2 - '1'];
            size_t length = n - 3 < 128 ? n - 3 : 128;
            memcpy(line, m + 3, length);
            line[length] = 0;
            if (strncmp(line, ";;;", 3) == 0)
                *line = 0;
        }
        return 0;
    case '(': /* "(" + line number + "1" header or "0" tail */
        value = n > 2 ? digits(m + 1, n - 2) : -1;
        if (value < 1 || value > 8 || (m[n - 1] != '0' && m[n - 1] != '1'))
            return REFUSED;
        add(reply, "%s", (m[n - 1] == '1' ? header : tail)[value - 1]);
        return 0;
    case ':':
    case 'U':
    case ']':
    case 'V':
    case 'X':
        return 0;
    case 'b':
        document = NO_DOCUMENT;
        return 0;
    case 'L':
        if (c2 != '&' || document != NO_DOCUMENT)
            return REFUSED;
        document = FISCAL;
        document_type = n > 2 && m[2] == '2' ? 'C' : 'I';
        document_number = document_type == 'C' ? ++last_note : ++last_invoice;
        memset(&open_totals, 0, sizeof open_totals);
        items = 0;
        add(reply, "%u*%u", document_number,
            document_type == 'C' ? cancelled_note : cancelled_invoice);
        return 0;
    case 'N':
        return item(m, n, 10, open_totals.sale, 1);
    case 'H':
        return item(m, n, 12, open_totals.sale, 1);
    case '[':
        return item(m, n, 10, open_totals.discount, 0);
    case '`':
        return item(m, n, 12, open_totals.discount, 0);
    case 'R':
        return item(m, n, 10, open_totals.returned, 0);
    case 'I':
        return item(m, n, 12, open_totals.returned, 0);
    case '\\':
        return adjust(m, n, open_totals.discount);
    case '~':
        return adjust(m, n, open_totals.sale);
    case 'O':
        if (c2 != '1' && c2 != 'T')
            return REFUSED;
        add(reply, "%lld", subtotal());
        return 0;
    case 'P':
    case 'a':
    case 0x95:
        return document == FISCAL ? 0 : REFUSED;
    case 'M':
        if (document != FISCAL)
            return REFUSED;
        for (int tax = 0; tax < TAXES; tax++) {
            today.totals.sale[tax] += open_totals.sale[tax];
            today.totals.returned[tax] += open_totals.returned[tax];
            today.totals.discount[tax] += open_totals.discount[tax];
        }
        if (document_type == 'C') {
            today.notes++;
        } else {
            today.invoices++;
            now(last_invoice_time);
        }
        issue(document_type, document_number);
        document = NO_DOCUMENT;
        return 0;
    case 'Q':
        if (document == FISCAL && document_type == 'C') {
            cancelled_note = document_number;
            today.cancelled_notes++;
        } else if (document == FISCAL) {
            cancelled_invoice = document_number;
            today.cancelled_invoices++;
        }
        document = NO_DOCUMENT;
        return 0;
    case 'S':
        if (document != NO_DOCUMENT)
            return REFUSED;
        document = NON_FISCAL;
        return 0;
    case 'T':
        if (document != NON_FISCAL)
            return REFUSED;
        issue('N', ++last_non_fiscal);
        today.non_fiscal++;
        document = NO_DOCUMENT;
        return 0;
    case 'h': /* "h" + type + "0" + number in 8 digits */
        value = n > 3 ? digits(m + 3, n - 3) : -1;
        return value >= 0 && is_issued(c2, (uint32_t)value) ? 0 : REFUSED;
    case 'Z':
        if (document != NO_DOCUMENT || z_count == sizeof zs / sizeof zs[0])
            return REFUSED;
        now(today.closed);
        zs[z_count++] = today;
        memset(&today, 0, sizeof today);
        return 0;
    case 'W': /* "W0" + first Z + last Z, or "W1" + first date + last date, 8 digits each */
        if (n != 18)
            return REFUSED;
        if (c2 == '0')
            return digits(m + 2, 8) >= 1 && digits(m + 2, 8) <= digits(m + 10, 8) &&
                           digits(m + 10, 8) <= z_count
                       ? 0
                       : REFUSED;
        return c2 == '1' && real_date(m + 2) > 0 && real_date(m + 2) <= real_date(m + 10)
                   ? 0
                   : REFUSED;
    case 'Y':
        value = n > 2 ? digits(m + 2, n - 2) : 0;
        if ((c2 == '4' || c2 == '8') && (value < 1 || value > z_count))
            return REFUSED;
        switch (c2) {
        case '0':
            report_informative(reply);
            return 0;
        case '1':
            report_mf(reply, &today, z_count, z_count ? zs[z_count - 1].closed : "000000000000");
            return 0;
        case '3':
            add(reply, "%u*%u*%u*%u", last_invoice, cancelled_invoice, last_note, cancelled_note);
            return 0;
        case '4':
            report_mf(reply, &zs[value - 1], (uint32_t)value, zs[value - 1].closed);
            return 0;
        case '6':
        case '8':
            if (c2 == '6')
                report_mf2(reply, &today, z_count, z_count ? zs[z_count - 1].closed : "000000000000", 0);
            else
                report_mf2(reply, &zs[value - 1], (uint32_t)value, zs[value - 1].closed, 1);
            return 0;
        case '7':
            report_mt(reply);
            return 0;
        }
        return REFUSED;
    case 0x93:
        if (digits(m + 1, n - 1) < 0 || n - 1 > 9)
            return REFUSED;
        rate = digits(m + 1, n - 1);
        return 0;
    case 0x94:
        add(reply, "%lld", rate);
        return 0;
    case 0xB0:
        add(reply, "%s\x1c" "2.10\x1c" "T0000001\x1c" "00:11:22:33:44:55\x1c" "5", vcom_code());
        return 0;
    case 0xB1:
        add(reply, "127.0.0.1\x1c%s\x1c%s", ssid, setting("FENVALIX3FPI_SIGNAL", "70"));
        return 0;
    case 0xB3:
        if (strcmp(vcom_code(), "1") == 0 || strcmp(vcom_code(), "2") == 0)
            add(reply, "%s", url[0]);
        else
            add(reply, "%s\x1c%s\x1c%s", url[0], url[1], url[2]);
        return 0;
    case 0xB4:
        return network_set ? 0 : REFUSED;
    case 0xB5: /* FS + SSID + FS + key */
        message_field(m, n, 1, ssid, sizeof ssid);
        network_set = 1;
        return 0;
    case 0xB7: /* FS + whole URL, or FS + protocol and host + FS + path + FS + port */
        for (int i = 0; i < 3; i++)
            message_field(m, n, i + 1, url[i], sizeof url[i]);
        return 0;
    case 0xB8:
        return 0;
    case 0xBE: /* FS + firmware file name */
        message_field(m, n, 1, text, sizeof text);
        return *text ? 0 : REFUSED;
    case 0xBF:
        add(reply, "OFICINA;ALMACEN");
        return 0;
    }
    return REFUSED;
}

static uint32_t printer(const unsigned char *m, size_t n, char *reply)
{
    uint32_t code;
    if (n == 1 && m[0] == '.') {
        sprintf(reply, "%u", last_code);
        return 0;
    }
    code = command(m, n, reply);
    if (code)
        *reply = 0;
    return last_code = code;
}
