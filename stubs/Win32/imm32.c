/* Stand-in for the Windows input method manager (imm32), built as libimm32.so beside the program so
   that Mono finds it for "imm32". There is no input method editor here: a window has no input context
   and the editor is never open, so callers that switch it to half-width digits have nothing to do. */
void *ImmGetContext(void *hwnd)
{
    return 0;
}

int ImmGetOpenStatus(void *himc)
{
    return 0;
}

int ImmSetOpenStatus(void *himc, int open)
{
    return 0;
}

int ImmGetConversionStatus(void *himc, int *conversion, int *sentence)
{
    return 0;
}

int ImmSetConversionStatus(void *himc, int conversion, int sentence)
{
    return 0;
}

int ImmSimulateHotKey(void *hwnd, int hotKey)
{
    return 0;
}
