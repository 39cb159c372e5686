/* Stand-in for OblanorBasisD32.dll, the maker's licence and message library, which is not to be
   had here (see README). The licence part always refuses: no key is valid and the level it gives
   is negative. The message part is real: OblanorLoadMessages reads "id=text" lines and
   OblanorGetMsg returns the text of an id, or NULL. */
#include "utf16.h"

struct Msg {
    int nId;
    uint16_t *sText;
};
static struct Msg *m_Msgs;
static int m_nMsgs;

int OblanorSetKey(const uint16_t *sKey)
{
    (void)sKey;
    return 0;
}

int OblanorGetKeyLevel(int nProd, int nVer, int nLev, int *pLev)
{
    (void)nProd, (void)nVer, (void)nLev;
    *pLev = -1;
    return 0;
}

int OblanorGetKeyOptions(int nProd, int nVer, int nLev, uint32_t *pOpt1, uint32_t *pOpt2)
{
    (void)nProd, (void)nVer, (void)nLev;
    *pOpt1 = 0;
    *pOpt2 = 0;
    return 0;
}

int OblanorFreeMemory(void *p)
{
    free(p);
    return 1;
}

int OblanorLoadMessages(const uint16_t *sMsgFilePath)
{
    char *sPath = u16_to_path(sMsgFilePath);
    char *sText = read_text(sPath);
    free(sPath);
    if (!sText) return 0;
    for (int i = 0; i < m_nMsgs; i++) free(m_Msgs[i].sText);
    m_nMsgs = 0;
    char *p = sText, *sLine;
    while ((sLine = next_line(&p))) {
        char *e;
        long nId = strtol(sLine, &e, 10);
        while (*e == ' ' || *e == '\t') e++;
        if (e == sLine || *e != '=') continue;
        m_Msgs = realloc(m_Msgs, (m_nMsgs + 1) * sizeof *m_Msgs);
        m_Msgs[m_nMsgs].nId = (int)nId;
        m_Msgs[m_nMsgs++].sText = utf8_to_u16(e + 1);
    }
    free(sText);
    return 1;
}

const uint16_t *OblanorGetMsg(int nId)
{
    for (int i = 0; i < m_nMsgs; i++)
        if (m_Msgs[i].nId == nId) return m_Msgs[i].sText;
    return NULL;
}
