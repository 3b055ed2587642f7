/*
 * Stand-in for Windows' Imm32.dll, built as libImm32.so, which Mono loads for RWText's
 * Lib "Imm32.dll" declarations. It is not an input method: it only keeps, for each window, an
 * input context with its open status, conversion mode and sentence mode, so that a later call
 * reads what an earlier one set. Handles are 32-bit integers, as RWText declares them.
 */
#define MAX_ENTRIES 256

typedef struct { int open, conversion, sentence; } Context;
typedef struct { int hwnd, himc; } Window;

static Context contexts[MAX_ENTRIES + 1]; /* index 0 is no context */
static int context_count;
static Window windows[MAX_ENTRIES];
static int window_count;

static Window *find_window(int hwnd)
{
    int i;
    for (i = 0; i < window_count; i++)
        if (windows[i].hwnd == hwnd)
            return &windows[i];
    if (window_count == MAX_ENTRIES || context_count == MAX_ENTRIES)
        return 0;
    /* A window seen for the first time gets its own new context, closed. */
    windows[window_count].hwnd = hwnd;
    windows[window_count].himc = ++context_count;
    return &windows[window_count++];
}

static Context *find_context(int himc)
{
    return himc > 0 && himc <= context_count ? &contexts[himc] : 0;
}

int ImmGetContext(int hwnd)
{
    Window *w = find_window(hwnd);
    return w ? w->himc : 0;
}

int ImmReleaseContext(int hwnd, int himc)
{
    (void)hwnd;
    return find_context(himc) != 0;
}

int ImmGetOpenStatus(int himc)
{
    Context *c = find_context(himc);
    return c ? c->open : 0;
}

int ImmSetOpenStatus(int himc, int open)
{
    Context *c = find_context(himc);
    if (!c)
        return 0;
    c->open = open != 0;
    return 1;
}

int ImmGetConversionStatus(int himc, int *conversion, int *sentence)
{
    Context *c = find_context(himc);
    if (!c)
        return 0;
    *conversion = c->conversion;
    *sentence = c->sentence;
    return 1;
}

int ImmSetConversionStatus(int himc, int conversion, int sentence)
{
    Context *c = find_context(himc);
    if (!c)
        return 0;
    c->conversion = conversion;
    c->sentence = sentence;
    return 1;
}

/* Returns the window's previous context; hIMC 0 leaves the window without one. */
int ImmAssociateContext(int hwnd, int himc)
{
    Window *w = find_window(hwnd);
    int previous;
    if (!w)
        return 0;
    previous = w->himc;
    w->himc = himc;
    return previous;
}
