#!/usr/bin/env python3
"""Makes the small workbooks the DataInvoke tests ship, in the layout LibArea.YDZ_Excel reads:
a chart of accounts (one sheet per category), a trial balance for January 2023 and a voucher list.
Run in this folder: python3 make_workbooks.py"""
import zipfile
from xml.sax.saxutils import escape

def col(i):
    s = ""
    i += 1
    while i:
        i, r = divmod(i - 1, 26)
        s = chr(65 + r) + s
    return s

def sheet_xml(rows):
    out = ['<?xml version="1.0" encoding="UTF-8" standalone="yes"?>',
           '<worksheet xmlns="http://schemas.openxmlformats.org/spreadsheetml/2006/main"><sheetData>']
    for r, row in enumerate(rows):
        out.append('<row r="%d">' % (r + 1))
        for c, v in enumerate(row):
            ref = "%s%d" % (col(c), r + 1)
            if v is None or v == "":
                continue
            if isinstance(v, (int, float)):
                out.append('<c r="%s"><v>%s</v></c>' % (ref, v))
            else:
                out.append('<c r="%s" t="inlineStr"><is><t>%s</t></is></c>' % (ref, escape(v)))
        out.append('</row>')
    out.append('</sheetData></worksheet>')
    return "".join(out)

def workbook(path, sheets):
    with zipfile.ZipFile(path, "w", zipfile.ZIP_DEFLATED) as z:
        z.writestr("[Content_Types].xml",
            '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
            '<Types xmlns="http://schemas.openxmlformats.org/package/2006/content-types">'
            '<Default Extension="rels" ContentType="application/vnd.openxmlformats-package.relationships+xml"/>'
            '<Default Extension="xml" ContentType="application/xml"/>'
            '<Override PartName="/xl/workbook.xml" ContentType="application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml"/>'
            + "".join('<Override PartName="/xl/worksheets/sheet%d.xml" ContentType="application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml"/>' % (i + 1) for i in range(len(sheets)))
            + '</Types>')
        z.writestr("_rels/.rels",
            '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
            '<Relationships xmlns="http://schemas.openxmlformats.org/package/2006/relationships">'
            '<Relationship Id="rId1" Type="http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument" Target="xl/workbook.xml"/>'
            '</Relationships>')
        z.writestr("xl/workbook.xml",
            '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
            '<workbook xmlns="http://schemas.openxmlformats.org/spreadsheetml/2006/main" xmlns:r="http://schemas.openxmlformats.org/officeDocument/2006/relationships"><sheets>'
            + "".join('<sheet name="%s" sheetId="%d" r:id="rId%d"/>' % (escape(n), i + 1, i + 1) for i, (n, _) in enumerate(sheets))
            + '</sheets></workbook>')
        z.writestr("xl/_rels/workbook.xml.rels",
            '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
            '<Relationships xmlns="http://schemas.openxmlformats.org/package/2006/relationships">'
            + "".join('<Relationship Id="rId%d" Type="http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet" Target="worksheets/sheet%d.xml"/>' % (i + 1, i + 1) for i in range(len(sheets)))
            + '</Relationships>')
        for i, (_, rows) in enumerate(sheets):
            z.writestr("xl/worksheets/sheet%d.xml" % (i + 1), sheet_xml(rows))

# Chart of accounts: one sheet per category, title row, header row, then accounts (code rule 4-2).
head = ["编码", "名称", "余额方向", "辅助核算", "外币", "数量"]
def chart(title, accts):
    return [[title], head] + accts
workbook("科目表.xlsx", [
    ("资产", chart("资产类科目", [
        ["1001", "库存现金", "借", "", "", ""],
        ["1002", "银行存款", "借", "", "", ""],
        ["100201", "工行", "借", "", "", ""],
        ["100202", "建行", "借", "", "", ""],
        ["1122", "应收账款", "借", "客户", "", ""]])),
    ("负债", chart("负债类科目", [
        ["2202", "应付账款", "贷", "供应商", "", ""],
        ["2221", "应交税费", "贷", "", "", ""]])),
    ("权益", chart("权益类科目", [
        ["4001", "实收资本", "贷", "", "", ""],
        ["4002", "资本公积", "贷", "", "", ""]])),
    ("损益", chart("损益类科目", [
        ["6001", "主营业务收入", "贷", "", "", ""],
        ["6602", "管理费用", "借", "", "", ""]])),
])

# Trial balance of January 2023. 1002 has no row of its own (its children add up); 1122 and 2202
# have item rows only (code_item, name_item).
workbook("科目余额表#示例公司#2023年01月.xlsx", [
    ("科目余额表", [
        ["科目编码", "科目名称", "期初余额", "", "本期发生额", "", "本年累计发生额", "", "期末余额", ""],
        ["", "", "借方", "贷方", "借方", "贷方", "借方", "贷方", "借方", "贷方"],
        ["1001", "库存现金", 1000, 0, 0, 500, 0, 500, 500, 0],
        ["100201", "工行", 30000, 0, 2000, 0, 2000, 0, 32000, 0],
        ["100202", "建行", 20000, 0, 0, 0, 0, 0, 20000, 0],
        ["1122_C01", "应收账款_客户甲", 5000, 0, 0, 2000, 0, 2000, 3000, 0],
        ["1122_C02", "应收账款_客户乙", 3000, 0, 11300, 0, 11300, 0, 14300, 0],
        ["2202_S01", "应付账款_供应商甲", 0, 6000, 0, 0, 0, 0, 0, 6000],
        ["4001", "实收资本", 0, 53000, 0, 0, 0, 0, 0, 53000]])])

# Vouchers of January and February: the first line of a voucher carries date and number.
workbook("凭证列表.xlsx", [
    ("凭证列表", [
        ["日期", "凭证字号", "摘要", "科目", "借方金额", "货方金额", "制单人", "审核人", "附件"],
        ["2023-01-05", "记-1", "收到货款", "100201 工行", 2000, 0, "张三", "李四", 1],
        ["", "", "收到货款", "1122 应收账款_C01客户甲", 0, 2000, "", "", ""],
        ["2023-01-10", "记-2", "销售", "1122 应收账款_C02客户乙", 11300, 0, "张三", "李四", 2],
        ["", "", "销售", "6001 主营业务收入", 0, 10000, "", "", ""],
        ["", "", "销售", "2221 应交税费", 0, 1300, "", "", ""],
        ["2023-01-20", "记-3", "报销", "6602 管理费用", 500, 0, "张三", "李四", 0],
        ["", "", "报销", "1001 库存现金", 0, 500, "", "", ""],
        ["2023-02-08", "记-1", "付款", "2202 应付账款_S01供应商甲", 4000, 0, "张三", "李四", 1],
        ["", "", "付款", "100202 建行", 0, 4000, "", "", ""]])])
