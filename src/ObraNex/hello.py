# Decimal arithmetic for ObraNex.cal_Python: hello.py num1 num2 op digits
# Prints (num1, num2, op, digits, Decimal('answer')), the answer rounded half up to digits places.
import sys
from decimal import Decimal, ROUND_HALF_UP, getcontext

getcontext().prec = 60
a, b, op, digits = Decimal(sys.argv[1]), Decimal(sys.argv[2]), sys.argv[3], int(sys.argv[4])
answer = {"+": lambda: a + b, "-": lambda: a - b, "*": lambda: a * b, "/": lambda: a / b}[op]()
print((sys.argv[1], sys.argv[2], op, digits, answer.quantize(Decimal(1).scaleb(-digits), rounding=ROUND_HALF_UP)))
